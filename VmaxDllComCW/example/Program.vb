''' <summary>
''' Does what a point-of-sale program does with the printer: one sale of two items paid in cash.
''' </summary>
Module Program
    Sub Main()
        Dim printer As Object = CreateObject("VmaxDllCom_CW.VmaxDllComCWClass")
        Dim version As String = ""
        printer.GetVersion(version)
        Console.WriteLine(version)

        If printer.OpenPort(1) <> 0 Then
            Console.WriteLine("No printer on port 1")
            Return
        End If
        printer.OpenFD(0, "0001", "0001", "Cliente", "", "", "", "")
        printer.ItemFD(0, "", "", "Cafe", "1001", 1000, 150, "Un", 1, 0, 0, 0)
        printer.ItemFD(0, "", "", "Pan", "1002", 2000, 100, "Un", 1, 0, 0, 0)
        printer.PaymentFD(0, 0, "Efectivo", 500)
        printer.CloseFD()
        Console.WriteLine("Document " & printer.s_DocumentNumber & ", total " & printer.l_Total & ", change " & printer.l_Change)
        printer.ClosePort()
    End Sub
End Module
