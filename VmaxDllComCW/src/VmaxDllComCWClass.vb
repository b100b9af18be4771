''' <summary>
''' Each public method runs one request/reply exchange with the printer through vmax2fpi.dll. It
''' returns the DLL's error code, where SUCCESS (0) means the exchange completed. Reply values are
''' copied into the public fields below rather than returned. The DLL functions take no handle, so
''' the open port and the frame being built belong to the DLL, not to an instance. Two calls must
''' therefore never run at the same time, even on different instances.
''' </summary>
<ComClass(VmaxDllComCWClass.ClassId, VmaxDllComCWClass.InterfaceId, VmaxDllComCWClass.EventsId)> _
Public Class VmaxDllComCWClass

#Region "Order COM Interop Constants"
    ''' <summary>
    ''' GetVersion joins these three constants into "VMAXDllCom_CW.DLL v1.02.531", followed by the
    ''' DLL's own version text.
    ''' </summary>
    Private Const CLASS_VERSION_H As String = "1"
    ''' <summary>
    ''' Kept as text so the leading zero survives. The middle part of the version therefore reads
    ''' "02", where a numeric constant would print as "2".
    ''' </summary>
    Private Const CLASS_VERSION_L As String = "02"
    ''' <summary>
    ''' Leads the string GetVersion builds. The " v" separator and the three dotted parts come after
    ''' it.
    ''' </summary>
    Private Const CLASS_NAME As String = "VMAXDllCom_CW.DLL"
    ''' <summary>
    ''' Forms the third dotted part of the version text. It is joined as a string, so it appears
    ''' exactly as written here, with no formatting applied.
    ''' </summary>
    Private Const CLASS_COUNTRY_CODE As String = "531"
#End Region

#Region "Manejo de Colas de Respuestas o resultados"
    ''' <summary>
    ''' These values serve both as GetCommunicationState results and as GetLastCommError codes. The
    ''' polling loops compare against PORT_BUSY or IDLE, and every method treats SUCCESS as the only
    ''' good result. SetFiscalData also returns IDLE when its key does not match.
    ''' </summary>
    Private Const SUCCESS As UInt32 = 0
    ''' <summary>
    ''' The polling loops stop on any state other than PORT_BUSY. Reaching IDLE therefore ends a
    ''' wait just as any other non-busy state does; only the GetLastCommError call that follows
    ''' decides success.
    ''' </summary>
    Private Const IDLE As UInt32 = 1
    ''' <summary>
    ''' Every polling loop in the class repeats while GetCommunicationState returns this value and
    ''' exits on any other. A state that stays at 2 keeps the calling thread inside that loop, and
    ''' no timeout is applied here.
    ''' </summary>
    Private Const PORT_BUSY As UInt32 = 2
    Private Const PRO_RESP_COMM As UInt32 = 3
    Private Const COMMAND_ANSWER As UInt32 = 4
#End Region

#Region "Commands Dependent Constants"
    Private Const ESC As UInt32 = 27
    Private Const FS As UInt32 = 28
#End Region

#Region "Resultados retornados por los metodos, via DLL"

    ''' <summary>
    ''' Every method writes these fields only when its exchange succeeds, so after a failure they
    ''' keep the values of the last successful call. ItemFD is the one exception: it sets
    ''' s_ItemsSold to "-1" on failure. Several fields, such as s_DocumentNumber, l_Total, s_Date,
    ''' s_Time and the per-rate totals, are written by more than one method, so they hold whatever
    ''' the latest of those calls received.
    ''' </summary>
    Public l_CodResp As UInt32
    ''' <summary>
    ''' Filled from reply field 2 of GetFiscalStatus and parsed as a UInt32. An empty field gives 0
    ''' rather than leaving the previous value in place.
    ''' </summary>
    Public l_State As UInt32

    ''' <summary>
    ''' Reply field 3 of GetFiscalStatus. It is kept as raw text cut to its reported length, so any
    ''' leading zeros stay; an empty field gives "0".
    ''' </summary>
    Public s_StatusBit As String

    'GetControlProgramFeatures
    Public s_PrinterStatus As String
    ''' <summary>
    ''' Reply field 1 of GetSerializationData. SetFiscalData refreshes it by calling that method,
    ''' then appends it after the name and CRIB text when it computes its checksum.
    ''' </summary>
    Public s_NSF As String
    ''' <summary>
    ''' Reply field 2 of GetSerializationData, cut to its reported length. An empty field gives ""
    ''' rather than "0".
    ''' </summary>
    Public s_NSP As String
    ''' <summary>
    ''' Reply field 3 of GetSerializationData, stored the same way as the fields around it.
    ''' </summary>
    Public s_NS_KF As String
    ''' <summary>
    ''' Reply field 4, the last field GetSerializationData reads.
    ''' </summary>
    Public s_NS_MA As String

    'Get Control Program Features
    Public s_CountryId As String
    ''' <summary>
    ''' Reply fields 2 and 3 of GetControlProgramFeatures fill this field and i_FirmwareVersionLow
    ''' as two separate numbers. The class never joins them into a single version string.
    ''' </summary>
    Public i_FirmwareVersionHigh As UInt16
    ''' <summary>
    ''' Reply field 3 of GetControlProgramFeatures. An empty field gives 0.
    ''' </summary>
    Public i_FirmwareVersionLow As UInt16
    ''' <summary>
    ''' Reply field 4 of GetControlProgramFeatures, kept as text cut to its reported length.
    ''' </summary>
    Public s_PrinterBrand As String
    ''' <summary>
    ''' Reply field 5 of GetControlProgramFeatures. An empty field gives "".
    ''' </summary>
    Public s_PrinterModel As String
    ''' <summary>
    ''' Reply field 6 of GetControlProgramFeatures, parsed into a UInt16.
    ''' </summary>
    Public i_CW As UInt16
    ''' <summary>
    ''' Reply fields 7 to 9 of GetControlProgramFeatures fill this field, l_InfoSD and l_LeftOverMF
    ''' as UInt32 values. Each one is 0 when its field is empty.
    ''' </summary>
    Public l_InfoMF As UInt32
    Public l_InfoSD As UInt32
    Public l_LeftOverMF As UInt32
    ''' <summary>
    ''' Reply field 10 is the last one GetControlProgramFeatures reads. Unlike the three numeric
    ''' fields before it, it is kept as text cut to its reported length.
    ''' </summary>
    Public s_LeftOverSD As String

    'Get DateTime Information
    Public s_Date As String
    ''' <summary>
    ''' Written by GetDateAndTime and FiscalDocumentInfo, and by PrintCopy unless its reply is type
    ''' 10. An empty field gives "" in GetDateAndTime but "000000" in the other two, so an empty
    ''' time looks different depending on which call ran last. s_Date above follows the same pattern
    ''' with "00000000", and FiscalPeriodInformation also writes it.
    ''' </summary>
    Public s_Time As String

    'CRIB, Name, Phone Number and Address
    Public s_Name As String
    ''' <summary>
    ''' GetFiscalData fills this field from reply field 1 and s_Name from field 2. The declaration
    ''' order here is therefore the reverse of the reply's field order.
    ''' </summary>
    Public s_CRIB As String
    ''' <summary>
    ''' Reply field 3 of GetFiscalData. An empty field gives "".
    ''' </summary>
    Public s_PhoneNumber As String
    ''' <summary>
    ''' Reply fields 4 and 5 of GetFiscalData fill the two address lines, each "" when empty.
    ''' </summary>
    Public s_Address_1 As String
    Public s_Address_2 As String
    ''' <summary>
    ''' Reply fields 6 to 15 of GetFiscalData fill s_Tax_1 to s_Tax_10 in order, so s_Tax_n comes
    ''' from field n + 5. For example, s_Tax_7 is field 12.
    ''' </summary>
    Public s_Tax_1 As String
    Public s_Tax_2 As String
    Public s_Tax_3 As String
    Public s_Tax_4 As String
    Public s_Tax_5 As String
    Public s_Tax_6 As String
    Public s_Tax_7 As String
    Public s_Tax_8 As String
    Public s_Tax_9 As String
    ''' <summary>
    ''' s_Tax_10 comes from field 15, the last field GetFiscalData reads.
    ''' </summary>
    Public s_Tax_10 As String

    'Fiscal Document
    Public s_DocumentNumber As String

    'Fiscal Document Item
    Public s_ItemsSold As String

    'Fiscal Document SubTotal
    Public l_Exempt As UInt32
    ''' <summary>
    ''' Only FiscalDocumentInfo and PrintCopy fill the item-quantity fields. SubtotalFD writes
    ''' l_Exempt and the sales and tax pairs but leaves every quantity field as it was.
    ''' </summary>
    Public l_ExemptItemQty As UInt32
    ''' <summary>
    ''' SubtotalFD reads the rate-n sales amount from field 2n and its tax from field 2n + 1, so
    ''' rate 1 uses fields 2 and 3. FiscalDocumentInfo and PrintCopy fill the same fields from a
    ''' different layout.
    ''' </summary>
    Public l_Sales_1 As UInt32
    Public l_Sales_Tax_1 As UInt32
    ''' <summary>
    ''' In FiscalDocumentInfo and PrintCopy, the rate-n triple of sales, tax and quantity sits at
    ''' fields 3n + 11, 3n + 12 and 3n + 13. This rate-1 quantity therefore comes from field 16.
    ''' </summary>
    Public l_Tax1_ItemQty As UInt32
    Public l_Sales_2 As UInt32
    Public l_Sales_Tax_2 As UInt32
    Public l_Tax2_ItemQty As UInt32
    Public l_Sales_3 As UInt32
    Public l_Sales_Tax_3 As UInt32
    Public l_Tax3_ItemQty As UInt32
    ''' <summary>
    ''' Rate 4 as an example: SubtotalFD reads its sales and tax from fields 8 and 9, while
    ''' FiscalDocumentInfo reads fields 23, 24 and 25.
    ''' </summary>
    Public l_Sales_4 As UInt32
    Public l_Sales_Tax_4 As UInt32
    Public l_Tax4_ItemQty As UInt32
    Public l_Sales_5 As UInt32
    Public l_Sales_Tax_5 As UInt32
    Public l_Tax5_ItemQty As UInt32
    Public l_Sales_6 As UInt32
    Public l_Sales_Tax_6 As UInt32
    Public l_Tax6_ItemQty As UInt32
    Public l_Sales_7 As UInt32
    Public l_Sales_Tax_7 As UInt32
    Public l_Tax7_ItemQty As UInt32
    Public l_Sales_8 As UInt32
    Public l_Sales_Tax_8 As UInt32
    Public l_Tax8_ItemQty As UInt32
    Public l_Sales_9 As UInt32
    Public l_Sales_Tax_9 As UInt32
    Public l_Tax9_ItemQty As UInt32
    ''' <summary>
    ''' Rate 10 ends both layouts. It uses fields 20 and 21 in SubtotalFD, and fields 41, 42 and 43
    ''' in FiscalDocumentInfo and PrintCopy.
    ''' </summary>
    Public l_Sales_10 As UInt32
    Public l_Sales_Tax_10 As UInt32
    Public l_Tax10_ItemQty As UInt32

    ''' <summary>
    ''' l_Total is written by SubtotalFD, DiscountFD, SurchargeFD, ServiceChargeFD, CloseFD,
    ''' FiscalDocumentInfo and PrintCopy, so it reflects whichever of them ran last.
    ''' </summary>
    Public l_Total As UInt32
    ''' <summary>
    ''' Reply field 11 of FiscalDocumentInfo, and of PrintCopy when the reply type is not 10. No
    ''' other method writes it.
    ''' </summary>
    Public l_TotalTax As UInt32

    'Fiscal Document policy
    Public l_Discount As UInt32
    ''' <summary>
    ''' l_Discount, l_Donation and l_ServiceCharge come from fields 44, 45 and 46 of
    ''' FiscalDocumentInfo and PrintCopy. DiscountFD and ServiceChargeFD do not touch them; those
    ''' two store their reply in l_Total.
    ''' </summary>
    Public l_Donation As UInt32
    Public l_ServiceCharge As UInt32
    ''' <summary>
    ''' Fields 47 to 56 fill l_Payment_1 to l_Payment_10, so l_Payment_n comes from field 46 + n.
    ''' PaymentFD writes none of these; it fills l_AmountLeftToPay and l_Change instead.
    ''' </summary>
    Public l_Payment_1 As UInt32
    Public l_Payment_2 As UInt32
    Public l_Payment_3 As UInt32
    Public l_Payment_4 As UInt32
    Public l_Payment_5 As UInt32
    Public l_Payment_6 As UInt32
    Public l_Payment_7 As UInt32
    Public l_Payment_8 As UInt32
    Public l_Payment_9 As UInt32
    Public l_Payment_10 As UInt32

    ''' <summary>
    ''' Field 58 of FiscalDocumentInfo and PrintCopy. No method reads field 57 of those replies.
    ''' </summary>
    Public l_DocumentCanceled As UInt32
    ''' <summary>
    ''' Written only by PaymentFD, from its reply field 1; field 2 gives l_Change. Both are 0 when
    ''' their field is empty.
    ''' </summary>
    Public l_AmountLeftToPay As UInt32
    Public l_Change As UInt32

    'Fiscal Document InfoFD
    Public i_documentType As UInt16
    ''' <summary>
    ''' Set by FiscalDocumentInfo and PrintCopy from field 6, with "0000" when empty. OpenFD's
    ''' s_Branch parameter shadows this field, so opening a document leaves it unchanged.
    ''' </summary>
    Public s_Branch As String
    ''' <summary>
    ''' Field 7 of the same replies, with "0000" when empty.
    ''' </summary>
    Public s_POS As String
    ''' <summary>
    ''' Field 5 of FiscalDocumentInfo and PrintCopy, with "" when empty.
    ''' </summary>
    Public s_CustomerCRIB As String
    ''' <summary>
    ''' Fields 8 and 9 fill s_NKF and s_NKFAffected, each "" when empty.
    ''' </summary>
    Public s_NKF As String
    Public s_NKFAffected As String


    ''' <summary>
    ''' Only CloseNotFiscalDocument sets this field. It is separate from s_DocumentNumber, so
    ''' closing a non-fiscal document leaves the fiscal document number untouched.
    ''' </summary>
    Public s_DocumentNumber_NFD As String  'Document Number Not Fiscal Document

    'ZReport
    Public l_ZReportNumber As UInt32

    'FiscalPeriodInfo
    Public l_Total_InvoiceFinalConsumer As UInt32
    ''' <summary>
    ''' FiscalPeriodInformation reads four blocks of eleven values each: a total followed by ten
    ''' per-rate amounts. The first block starts at field 3, so its rate-n amount is field n + 3;
    ''' this rate-1 value is field 4.
    ''' </summary>
    Public l_TotalTax1_InvoiceFinalConsumer As UInt32
    Public l_TotalTax2_InvoiceFinalConsumer As UInt32
    Public l_TotalTax3_InvoiceFinalConsumer As UInt32
    Public l_TotalTax4_InvoiceFinalConsumer As UInt32
    Public l_TotalTax5_InvoiceFinalConsumer As UInt32
    Public l_TotalTax6_InvoiceFinalConsumer As UInt32
    Public l_TotalTax7_InvoiceFinalConsumer As UInt32
    Public l_TotalTax8_InvoiceFinalConsumer As UInt32
    Public l_TotalTax9_InvoiceFinalConsumer As UInt32
    Public l_TotalTax10_InvoiceFinalConsumer As UInt32
    ''' <summary>
    ''' The second block starts at field 14, so its rate-n amount is field n + 14; rate 10 lands on
    ''' field 24.
    ''' </summary>
    Public l_Total_InvoiceFiscalCredit As UInt32
    Public l_TotalTax1_InvoiceFiscalCredit As UInt32
    Public l_TotalTax2_InvoiceFiscalCredit As UInt32
    Public l_TotalTax3_InvoiceFiscalCredit As UInt32
    Public l_TotalTax4_InvoiceFiscalCredit As UInt32
    Public l_TotalTax5_InvoiceFiscalCredit As UInt32
    Public l_TotalTax6_InvoiceFiscalCredit As UInt32
    Public l_TotalTax7_InvoiceFiscalCredit As UInt32
    Public l_TotalTax8_InvoiceFiscalCredit As UInt32
    Public l_TotalTax9_InvoiceFiscalCredit As UInt32
    Public l_TotalTax10_InvoiceFiscalCredit As UInt32
    ''' <summary>
    ''' The third block starts at field 25, with rate n at field n + 25; rate 10 lands on field 35.
    ''' </summary>
    Public l_Total_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax1_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax2_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax3_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax4_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax5_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax6_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax7_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax8_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax9_CN_InvoiceFinalConsumer As UInt32
    Public l_TotalTax10_CN_InvoiceFinalConsumer As UInt32
    ''' <summary>
    ''' The fourth block starts at field 36, with rate n at field n + 36. Rate 10 is field 46, the
    ''' last of the numeric blocks.
    ''' </summary>
    Public l_Total_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax1_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax2_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax3_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax4_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax5_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax6_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax7_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax8_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax9_CN_InvoiceFiscalCredit As UInt32
    Public l_TotalTax10_CN_InvoiceFiscalCredit As UInt32

    ''' <summary>
    ''' Field 47 of FiscalPeriodInformation, kept as text. It is "0" when empty.
    ''' </summary>
    Public s_Initial_NKK As String
    ''' <summary>
    ''' Field 48 is the last field FiscalPeriodInformation reads.
    ''' </summary>
    Public l_CanceledDocuments As UInt32

#End Region

#Region "Order COM Interop Constants GUID"
    ''' <summary>
    ''' These GUIDs identify the class, its interface and its events to COM clients. Changing any of
    ''' them breaks clients registered against the current values.
    ''' </summary>
    Public Const ClassId As String = "3ad43223-f098-4efa-9a54-43b32faf7af3"
    Public Const InterfaceId As String = "424d61ea-62de-4e83-b436-b5dac05648c8"
    Public Const EventsId As String = "c3ad4646-eb5e-44f2-8e6e-13ebfe7cd22b"
#End Region

#Region "Declaraciones de Funciones de la DLL OrderDll.Dll"
    '-------------------------------------------------------------------------
    'PORT SERIAL INICIALIZING AND TERMINATING FUNCTIONS
    '-------------------------------------------------------------------------
    Private Declare Function OpenSerialPort Lib "vmax2fpi.dll" Alias "OpenSerialPort" (ByVal iSerialPort As UInt16, ByVal lBaudRate As UInt32) As UInt32
    ''' <summary>
    ''' Takes no argument, so one instance can close a port that another instance opened.
    ''' </summary>
    Private Declare Function CloseSerialPort Lib "vmax2fpi.dll" Alias "CloseSerialPort" () As UInt32

    '-------------------------------------------------------------------------
    'SENDING FRAME FUNCTIONS
    '-------------------------------------------------------------------------
    Private Declare Function SendSerialMessage Lib "vmax2fpi.dll" Alias "SendSerialMessage" () As UInt32
    Private Declare Function ResendSerialMessage Lib "vmax2fpi.dll" Alias "ResendSerialMessage" () As UInt32

    '-------------------------------------------------------------------------
    'FRAME FIELDS FUNCTIONS
    '-------------------------------------------------------------------------
    Private Declare Function AddMessageField Lib "vmax2fpi.dll" Alias "AddMessageField" (ByVal szField As String, ByVal lFieldLength As UInt32) As UInt32
    ''' <summary>
    ''' Every method calls this before adding its first field, so each command starts a new frame.
    ''' </summary>
    Private Declare Sub PurgeMessage Lib "vmax2fpi.dll" Alias "PurgeMessage" ()

    '-------------------------------------------------------------------------
    'RECEIVING FRAME FUNCTIONS
    '-------------------------------------------------------------------------
    Private Declare Function GetMessageField Lib "vmax2fpi.dll" Alias "GetMessageField" (ByVal szField As String, ByRef lFieldLength As UInt32, ByVal lAnswerField As UInt32) As UInt32

    '-------------------------------------------------------------------------
    'COMMUNICATION STATUS FUNCTIONS
    '-------------------------------------------------------------------------
    Private Declare Function GetFieldCounter Lib "vmax2fpi.dll" Alias "GetFieldCounter" () As UInt32
    ''' <summary>
    ''' Each exchange method polls this after SendSerialMessage. The class compares its result only
    ''' with PORT_BUSY.
    ''' </summary>
    Private Declare Function GetCommunicationState Lib "vmax2fpi.dll" Alias "GetCommunicationState" () As UInt32
    ''' <summary>
    ''' Read once per exchange, after the state leaves PORT_BUSY. This code, not the state, decides
    ''' whether reply fields are parsed.
    ''' </summary>
    Private Declare Function GetLastCommError Lib "vmax2fpi.dll" Alias "GetLastCommError" () As UInt32

    '-------------------------------------------------------------------------
    'AUXILIARY FUNCTIONS
    '-------------------------------------------------------------------------
    Private Declare Sub GetApiVersion Lib "vmax2fpi.dll" Alias "GetApiVersion" (ByVal szVersion As String)
    ''' <summary>
    ''' Called only by VersionNetFrameWork, which passes the caller's string through unchanged.
    ''' </summary>
    Private Declare Function CheckRegistryKeyExistance Lib "vmax2fpi.dll" Alias "CheckRegistryKeyExistance" (ByVal szVersion As String) As Boolean

    '-------------------------------------------------------------------------
    'OPTIONAL FUNCTIONS
    '-------------------------------------------------------------------------
    Private Declare Function GetSentFrame Lib "vmax2fpi.dll" Alias "GetSentFrame" (ByVal sSentBuffer As String, ByRef lBufferLength As UInt32) As UInt32
    Private Declare Function GetReceivedFrame Lib "vmax2fpi.dll" Alias "GetReceivedFrame" (ByVal sReceivedBuffer As String, ByRef lBufferLength As UInt32) As UInt32
    ''' <summary>
    ''' The result is written into szOutString, so the caller must pass a buffer already sized to
    ''' hold it.
    ''' </summary>
    Private Declare Sub CharSubstitution Lib "vmax2fpi.dll" Alias "CharSubstitution" (ByVal szInString As String, ByVal szOutString As String)
    ''' <summary>
    ''' The checksum is a 16-bit value, so its decimal text is one to five digits long.
    ''' </summary>
    Private Declare Function Fletcher16 Lib "vmax2fpi.dll" Alias "Fletcher16" (ByVal szField As String, ByVal lFieldLength As UInt32, ByVal parm As String) As UInt16
#End Region

#Region "Implementaciones de los Metodos de la Class COM"

    ' A creatable COM class must have a Public Sub New()
    ' with no parameters.
    Public Sub New()
        ' No field is initialised here. Before a successful call, every numeric result field is 0
        ' and every string field is Nothing.
        MyBase.New()
    End Sub

    '-----------------------------------------------------
    'Implementacion del Metodo: Get DLL Version
    '-----------------------------------------------------
    Public Sub GetVersion(ByRef sVersion As String)
        Dim sDllVersion As String
        ' The DLL writes the version into this 100-character buffer. RTrim then drops the unused
        ' padding.
        sDllVersion = Space(100)
        ' A Declare passes a ByVal String as a writable character buffer, which is how the DLL can
        ' fill sDllVersion in place. GetMessageField fills each tmpDim buffer the same way.
        GetApiVersion(sDllVersion)
        sDllVersion = RTrim(sDllVersion)
        ' If the DLL writes no text, the buffer stays all spaces and RTrim removes them all. The
        ' result then ends with the single space that separates the two parts.
        sVersion = CLASS_NAME & " v" & CLASS_VERSION_H & "." & CLASS_VERSION_L & "." & CLASS_COUNTRY_CODE & " " & sDllVersion
    End Sub

    '-----------------------------------------------------
    'Implementacion del Metodo: Version Net Framework
    '-----------------------------------------------------
    Public Function VersionNetFrameWork(ByRef sVersion As String) As Boolean
        ' The DLL's Boolean answer is returned unchanged.
        If CheckRegistryKeyExistance(sVersion) Then
            ' Nothing here inspects the installed framework. The result comes only from the DLL's
            ' check of the text in sVersion.
            VersionNetFrameWork = True
        Else
            VersionNetFrameWork = False
        End If
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo: OpenPort 
    '-----------------------------------------------------
    Public Function OpenPort(ByVal numPuerto As UInt16) As UInt32
        ' The baud rate is fixed at 9600; only the port number comes from the caller. The DLL's
        ' result code is returned as is.
        OpenPort = OpenSerialPort(numPuerto, 9600)
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo: ClosePort 
    '-----------------------------------------------------
    Public Function ClosePort() As UInt32
        ' The class holds no port state of its own, so closing needs no local cleanup; the DLL's
        ' code is returned as is.
        ClosePort = CloseSerialPort()
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Get Fiscal Status 
    '-----------------------------------------------------
    Public Function GetFiscalStatus() As UInt32
        ' tmpString holds each outgoing field's text, and tmpDim holds each incoming reply field.
        Dim tmpString As String
        Dim tmpDim As String
        ' GetMessageField sets this through its ByRef parameter on every read. It is 0 before the
        ' first read.
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        ' Clearing the DLL's frame first keeps fields left from an earlier command, including one
        ' that failed, out of this one.
        PurgeMessage()
        ' The first field of every frame is the one-character command. For this status query it is
        ' a single space.
        tmpString = " "
        ' The value AddMessageField returns lands in iFieldCounter, but the polling loop
        ' overwrites it before it is ever read.
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' The return value of SendSerialMessage is discarded. A failed send shows up only through
        ' GetLastCommError once the state leaves PORT_BUSY.
        SendSerialMessage()

        ' This loop busy-waits, without sleeping, until the DLL leaves PORT_BUSY. The calling
        ' thread is blocked for the whole exchange.
        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        ' iFieldCounter is reused for several purposes. From here on it holds the DLL's error
        ' code, which becomes the return value unless the reply is parsed.
        iFieldCounter = GetLastCommError()

        ' On any nonzero code the method skips straight to the return, so l_CodResp, l_State and
        ' s_StatusBit keep their earlier values.
        If iFieldCounter = SUCCESS Then
            ' Each reply field is read into a fresh 200-character buffer. lFieldLength is set by
            ' the DLL, and 0 means the field was empty, which gives the default value.
            tmpDim = Space(200)
            ' Reply fields are numbered from 1; field 1 is the printer's response code.
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' UInt32.Parse tolerates the trailing spaces left in the buffer. It throws
                ' FormatException for a non-numeric field and OverflowException above 4294967295,
                ' so a malformed reply surfaces as an exception, not as a return code.
                l_CodResp = UInt32.Parse(tmpDim)
            Else
                l_CodResp = 0
            End If

            tmpDim = Space(200)
            ' Field 2 carries the state value and is parsed the same way as field 1.
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                l_State = UInt32.Parse(tmpDim)
            Else
                l_State = 0
            End If

            tmpDim = Space(200)
            ' Field 3 is read as text rather than parsed as a number.
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 3)
            If lFieldLength > 0 Then
                ' Mid keeps exactly the reported length. For a length of 4, the first four buffer
                ' characters are kept and the remaining 196 spaces are dropped.
                s_StatusBit = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty field gives "0" here, while most other string results in the class
                ' default to "".
                s_StatusBit = "0"
            End If

            ' The GetMessageField results are not checked. Once the exchange itself succeeded, the
            ' method reports SUCCESS.
            iFieldCounter = SUCCESS
        End If

        ' The result is either the nonzero DLL error or SUCCESS after parsing. A parse failure
        ' throws before this line is reached.
        GetFiscalStatus = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo: Get Control Program Features 
    '-----------------------------------------------------
    Public Function GetControlProgramFeatures() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        ' The frame is cleared before the "!" command is added, as in each exchange method.
        PurgeMessage()
        ' Reply fields 1 to 10 map in order onto the fields below, from s_CountryId to
        ' s_LeftOverSD.
        tmpString = New String("!"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' After sending, the wait and the error check below follow the same pattern as
        ' GetFiscalStatus.
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' If the exchange failed, none of the ten feature fields is touched.
        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' Mid cuts the buffer to the reported length, dropping the padding.
                s_CountryId = Mid(tmpDim, 1, lFieldLength)
            Else
                s_CountryId = ""
            End If

            ' Field 2 is parsed with UInt16.Parse directly on the padded buffer, which accepts the
            ' trailing spaces.
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                ' UInt16.Parse throws OverflowException for a value above 65535. The same applies
                ' to i_FirmwareVersionLow and i_CW.
                i_FirmwareVersionHigh = UInt16.Parse(tmpDim)
            Else
                i_FirmwareVersionHigh = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 3)
            If lFieldLength > 0 Then
                i_FirmwareVersionLow = UInt16.Parse(tmpDim)
            Else
                i_FirmwareVersionLow = 0
            End If


            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 4)
            If lFieldLength > 0 Then
                s_PrinterBrand = Mid(tmpDim, 1, lFieldLength)
            Else
                s_PrinterBrand = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 5)
            If lFieldLength > 0 Then
                s_PrinterModel = Mid(tmpDim, 1, lFieldLength)
            Else
                s_PrinterModel = ""
            End If

            ' Field 6 fills i_CW. A value above 65535 throws rather than returning an error code.
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 6)
            If lFieldLength > 0 Then
                i_CW = UInt16.Parse(tmpDim)
            Else
                i_CW = 0
            End If

            ' Fields 7 to 9 are parsed as UInt32 values. A value above 4294967295 throws
            ' OverflowException instead of returning a code.
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 7)
            If lFieldLength > 0 Then
                l_InfoMF = UInt32.Parse(tmpDim)
            Else
                l_InfoMF = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 8)
            If lFieldLength > 0 Then
                l_InfoSD = UInt32.Parse(tmpDim)
            Else
                l_InfoSD = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 9)
            If lFieldLength > 0 Then
                l_LeftOverMF = UInt32.Parse(tmpDim)
            Else
                l_LeftOverMF = 0
            End If

            ' Field 10 is cut to its length with Mid and kept as text.
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 10)
            If lFieldLength > 0 Then
                s_LeftOverSD = Mid(tmpDim, 1, lFieldLength)
            Else
                s_LeftOverSD = ""
            End If

            ' Success is reported once all ten fields have been read, whatever each individual
            ' GetMessageField call returned.
            iFieldCounter = SUCCESS
        End If

        GetControlProgramFeatures = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo: Get Serialization Data 
    '-----------------------------------------------------
    Public Function GetSerializationData() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' Chr(34) is the double-quote character, which serves as the command byte for this query.
        tmpString = New String(Chr(34), 1)
        ' Only the one-character command is sent; this query takes no arguments.
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' A failed exchange leaves all four serial fields unchanged. It also makes SetFiscalData
        ' stop before building its data frame.
        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' SetFiscalData reads s_NSF when it builds its checksum, which is why it calls
                ' this method first.
                s_NSF = Mid(tmpDim, 1, lFieldLength)
            Else
                s_NSF = ""
            End If

            tmpDim = Space(200)
            ' Fields 2 to 4 fill s_NSP, s_NS_KF and s_NS_MA in order, each cut to its reported
            ' length.
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                s_NSP = Mid(tmpDim, 1, lFieldLength)
            Else
                s_NSP = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 3)
            If lFieldLength > 0 Then
                s_NS_KF = Mid(tmpDim, 1, lFieldLength)
            Else
                s_NS_KF = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 4)
            If lFieldLength > 0 Then
                s_NS_MA = Mid(tmpDim, 1, lFieldLength)
            Else
                s_NS_MA = ""
            End If

            iFieldCounter = SUCCESS
        End If

        GetSerializationData = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Set DateAndTime 
    '-----------------------------------------------------
    Public Function SetDateAndTime(ByVal s_Date As String, ByVal s_Time As String) As UInt32
        ' The parameters shadow the public s_Date and s_Time fields, so setting the clock does not
        ' update them; only GetDateAndTime does.
        Dim tmpString As String
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' "#" selects the set-clock command. The date and the time follow as two separate fields.
        tmpString = New String("#"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' Exactly 8 and 6 characters are sent regardless of the strings' lengths. Callers must
        ' therefore pass an 8-character date and a 6-character time.
        iFieldCounter = AddMessageField(s_Date, 8)
        iFieldCounter = AddMessageField(s_Time, 6)
        ' The frame carries three fields in all: the "#" command, 8 date characters and 6 time
        ' characters.
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' No reply fields are read; the DLL error code is the whole result.
        SetDateAndTime = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo: Get DateAndTime 
    '-----------------------------------------------------
    Public Function GetDateAndTime() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' Reply field 1 is the date and field 2 the time, each cut to its reported length.
        tmpString = New String("$"c, 1)
        ' The "$" query sends only the command byte.
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' Both fields are read only when the exchange succeeded; otherwise s_Date and s_Time keep
        ' their earlier values.
        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                s_Date = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty date gives "" here. FiscalDocumentInfo, PrintCopy and
                ' FiscalPeriodInformation give "00000000" for the same field.
                s_Date = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                s_Time = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty time likewise gives "" here, but "000000" in FiscalDocumentInfo and
                ' PrintCopy.
                s_Time = ""
            End If

            iFieldCounter = SUCCESS
        End If

        GetDateAndTime = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Set Fiscal Data 
    '-----------------------------------------------------
    Public Function SetFiscalData(ByVal s_CRIB As String, ByVal s_Name As String, ByVal s_PhoneNumber As String, _
         ByVal s_Address1 As String, ByVal s_Address2 As String, ByVal i_Tax1 As UInt16, ByVal i_Tax2 As UInt16, _
         ByVal i_Tax3 As UInt16, ByVal i_Tax4 As UInt16, ByVal i_Tax5 As UInt16, ByVal i_Tax6 As UInt16, _
         ByVal i_Tax7 As UInt16, ByVal i_Tax8 As UInt16, ByVal i_Tax9 As UInt16, ByVal i_Tax10 As UInt16, _
         Optional ByVal l_Key As UInt32 = 0) As UInt32
        ' The taxpayer data is written only when l_Key equals the constant checked below. Any
        ' other key returns IDLE without touching the port. The parameters shadow the public
        ' s_CRIB, s_Name and s_PhoneNumber fields, so those fields keep what GetFiscalData last
        ' read.
        Dim tmpString As String
        ' tmpDim serves first as the CharSubstitution output buffer. Later it holds the checksum
        ' input and then the checksum's decimal text.
        Dim tmpDim As String
        ' checksum first holds the Fletcher16 result. It is then reused to hold the number of
        ' padding zeros.
        Dim checksum As UInt16
        ' Holds the five-character checksum text, which is sent as the last field of the data
        ' frame.
        Dim checksumdefault As String

        ' tmpDim receives CharSubstitution's output, so it must be sized before the first
        ' substitution.
        tmpDim = Space(200)

        ' The optional key defaults to 0. A call that omits it never reaches the port and gets
        ' IDLE back.
        If l_Key = 8275914 Then

            ' This call must run first because the checksum needs s_NSF, which only
            ' GetSerializationData fills. If it fails, its error code is returned and nothing is
            ' written.
            SetFiscalData = GetSerializationData()
            ' SetFiscalData doubles as the running result. It holds GetSerializationData's code
            ' here, then each later DLL result in turn.
            If SetFiscalData = SUCCESS Then

                ' GetSerializationData has already sent its own frame, so the frame is cleared
                ' again before the "%" data frame is built.
                PurgeMessage()
                tmpString = New String("%"c, 1)
                SetFiscalData = AddMessageField(tmpString, 1) 'POS_FD

                ' The CRIB goes out unchanged at its own length, without character substitution.
                SetFiscalData = AddMessageField(s_CRIB, Len(s_CRIB))

                ' tmpDim still holds the 200 spaces set above, which gives CharSubstitution room
                ' for its output.
                CharSubstitution(s_Name, tmpDim)
                ' The field length is taken from the input, not the substituted text. Exactly
                ' Len(s_Name) characters of the 200-character buffer are sent.
                SetFiscalData = AddMessageField(tmpDim, Len(s_Name))

                ' The phone number, like the CRIB, is not passed through CharSubstitution.
                SetFiscalData = AddMessageField(s_PhoneNumber, Len(s_PhoneNumber))

                ' The same tmpDim buffer is reused for each address line. Each substitution writes
                ' over the previous output, and that output has already been added to the frame.
                CharSubstitution(s_Address1, tmpDim)
                SetFiscalData = AddMessageField(tmpDim, Len(s_Address1))

                CharSubstitution(s_Address2, tmpDim)
                SetFiscalData = AddMessageField(tmpDim, Len(s_Address2))

                ' D4 pads each tax value to at least four digits; for example, 700 becomes "0700".
                ' Only four characters are sent, so each value must stay within 0 to 9999.
                tmpString = (i_Tax1).ToString("D4")
                ' Each tax field is sent as exactly four characters of the D4 text.
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax2).ToString("D4")
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax3).ToString("D4")
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax4).ToString("D4")
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax5).ToString("D4")
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax6).ToString("D4")
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax7).ToString("D4")
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax8).ToString("D4")
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax9).ToString("D4")
                SetFiscalData = AddMessageField(tmpString, 4)
                tmpString = (i_Tax10).ToString("D4")
                ' After the ten tax fields the frame holds 16 fields: the command, five text
                ' fields and ten tax values. The checksum comes next.
                SetFiscalData = AddMessageField(tmpString, 4)

                ' The checksum covers the unsubstituted name parameter, the CRIB parameter and
                ' s_NSF, concatenated in that order. Changing the order or any of the sources
                ' changes the value the printer receives.
                tmpDim = s_Name & s_CRIB & s_NSF
                ' The length passed is that of the joined text. For example, a 10-character name,
                ' an 11-character CRIB and a 10-character s_NSF give 31. The third argument is a
                ' fixed text handed to the DLL unchanged.
                checksum = Fletcher16(tmpDim, (Len(tmpDim)), "3L3p05")
                ' CStr gives the decimal text with no padding, one to five characters long.
                tmpDim = CStr(checksum)
                ' This left-pads the decimal checksum to five digits. For example, 123 needs 5 - 3
                ' = 2 zeros and becomes "00123", while 65535 needs none.
                checksum = 5 - Len(tmpDim)
                ' Mid with a length of 0 returns "", so a five-digit checksum passes through
                ' unpadded. Here "+" joins two strings.
                checksumdefault = Mid("00000", 1, checksum) + tmpDim
                ' Thanks to the padding above, the length sent is always 5.
                SetFiscalData = AddMessageField(checksumdefault, (Len(checksumdefault)))

                SendSerialMessage()

                ' As in the other methods, these loops wait until the DLL leaves PORT_BUSY.
                Do
                    SetFiscalData = GetCommunicationState()
                Loop While SetFiscalData = PORT_BUSY

                ' Any nonzero code here skips the two follow-up frames and is returned as is.
                SetFiscalData = GetLastCommError()

                ' Only a successful data frame triggers the two follow-up frames. Otherwise its
                ' error becomes the result.
                If SetFiscalData = SUCCESS Then
                    ' The "+" frame, with argument "0", and then the "." frame are sent only after
                    ' the data frame succeeded.
                    PurgeMessage()
                    ' The first follow-up frame is "+" with the one-character argument "0".
                    tmpString = New String("+"c, 1)
                    SetFiscalData = AddMessageField(tmpString, 1)

                    tmpString = New String("0"c, 1)
                    SetFiscalData = AddMessageField(tmpString, 1)
                    ' The error of the "+" frame is never read. Only the result of the "." frame,
                    ' taken by the GetLastCommError below, is returned.
                    SendSerialMessage()
                    Do
                        SetFiscalData = GetCommunicationState()
                    Loop While SetFiscalData = PORT_BUSY

                    ' The "." frame is built only after the "+" exchange has left PORT_BUSY, so
                    ' the two frames never overlap inside the DLL.
                    PurgeMessage()
                    tmpString = New String("."c, 1)
                    SetFiscalData = AddMessageField(tmpString, 1)
                    SendSerialMessage()
                    Do
                        SetFiscalData = GetCommunicationState()
                    Loop While SetFiscalData = PORT_BUSY

                    ' This is the method's final code whenever the key matched and the two
                    ' exchanges before it succeeded.
                    SetFiscalData = GetLastCommError()
                End If
            End If

        Else
            ' Returning IDLE here means no frame was built or sent at all.
            SetFiscalData = IDLE
        End If

    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo: Get Fiscal Data 
    '-----------------------------------------------------
    Public Function GetFiscalData() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' Reply fields 1 to 5 are the taxpayer strings and fields 6 to 15 the ten tax values. The
        ' tax values are kept as strings, not parsed.
        tmpString = New String("&"c, 1)
        ' "&" reads back the taxpayer data that SetFiscalData writes.
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY


        iFieldCounter = GetLastCommError()

        ' On failure, all fifteen fields keep their earlier values.
        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' No parameter shadows the public fields in this method, so these assignments do
                ' update them.
                s_CRIB = Mid(tmpDim, 1, lFieldLength)
            Else
                s_CRIB = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                ' Field 2 is the name, which SetFiscalData sent after CharSubstitution. It is
                ' stored as received, with no reverse substitution.
                s_Name = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Name = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 3)
            If lFieldLength > 0 Then
                s_PhoneNumber = Mid(tmpDim, 1, lFieldLength)
            Else
                s_PhoneNumber = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 4)
            If lFieldLength > 0 Then
                ' Fields 4 and 5 fill the two address lines.
                s_Address_1 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Address_1 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 5)
            If lFieldLength > 0 Then
                s_Address_2 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Address_2 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 6)
            If lFieldLength > 0 Then
                ' Each tax value is kept as the received text, so any leading zeros remain;
                ' nothing is parsed.
                s_Tax_1 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_1 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 7)
            If lFieldLength > 0 Then
                s_Tax_2 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_2 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 8)
            If lFieldLength > 0 Then
                s_Tax_3 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_3 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 9)
            If lFieldLength > 0 Then
                s_Tax_4 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_4 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 10)
            If lFieldLength > 0 Then
                s_Tax_5 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_5 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 11)
            If lFieldLength > 0 Then
                s_Tax_6 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_6 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 12)
            If lFieldLength > 0 Then
                s_Tax_7 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_7 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 13)
            If lFieldLength > 0 Then
                s_Tax_8 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_8 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 14)
            If lFieldLength > 0 Then
                s_Tax_9 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_9 = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 15)
            If lFieldLength > 0 Then
                ' Field 15 is the last one read.
                s_Tax_10 = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Tax_10 = ""
            End If

            iFieldCounter = SUCCESS
        End If

        GetFiscalData = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Printer Mechanism Diagnostics 
    '-----------------------------------------------------
    Public Function PrinterMechanismDiagnostics() As UInt32
        Dim tmpString As String
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' "/" takes no arguments, and its reply fields are not read.
        tmpString = New String("/"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY


        iFieldCounter = GetLastCommError()

        ' The result is the DLL error code alone; no public field changes.
        PrinterMechanismDiagnostics = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Line Feed 
    '-----------------------------------------------------
    Public Function LineFeed() As UInt32
        Dim tmpString As String
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' Here "0" is the command byte itself. In OpenDrawer and DiscountFD, "0" is an argument
        ' placed after the command.
        tmpString = New String("0"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' Only the exchange code is returned; the reply is not read.
        LineFeed = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Open Drawer 
    '-----------------------------------------------------
    Public Function OpenDrawer(ByVal i_DK As UInt16) As UInt32
        Dim tmpString As String
        Dim i_dk_as_str As String
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' "1" is the command byte, and the drawer argument follows as a second field.
        tmpString = New String("1"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' Any nonzero i_DK is sent as "1", so only two values ever reach the printer.
        If i_DK = 0 Then
            i_dk_as_str = "0"
        Else
            i_dk_as_str = "1"
        End If
        iFieldCounter = AddMessageField(i_dk_as_str, 1)
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' Only the exchange code is returned; no reply field is read.
        OpenDrawer = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Get Printer Status 
    '-----------------------------------------------------
    Public Function GetPrinterStatus() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' "?" requests the status, which comes back as a single text field.
        tmpString = New String("?"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' The status is kept as text, cut to its reported length.
                s_PrinterStatus = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty status field reads as "0000" rather than "".
                s_PrinterStatus = "0000"
            End If

            iFieldCounter = SUCCESS
        End If

        GetPrinterStatus = iFieldCounter
    End Function


    '-----------------------------------------------------
    'Implementacion del Metodo Open Fiscal Document 
    '-----------------------------------------------------
    Public Function OpenFD(ByVal i_documentType As UInt16, ByVal s_Branch As String, ByVal s_POS As String, _
     ByVal s_CustomerName As String, ByVal s_CustomerCRIB As String, ByVal s_NKF As String, _
     ByVal s_NKFAffected As String, ByVal s_Logo As String) As UInt32

        ' The parameters shadow the public i_documentType, s_Branch, s_POS, s_CustomerCRIB, s_NKF
        ' and s_NKFAffected fields, so opening a document does not update them; FiscalDocumentInfo
        ' does. s_CustomerName and s_Logo have no matching public field.
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' "@" opens a fiscal document. Ten fields follow it in a fixed order.
        tmpString = New String("@"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))

        ' ToString gives the decimal text. A type of 12 gives "12", and the one-character length
        ' below then sends only "1".
        tmpString = i_documentType.ToString()
        ' The length is fixed at 1, so the document type must be a single digit, 0 to 9.
        iFieldCounter = AddMessageField(tmpString, 1)
        ' Branch and POS are always sent as 4 characters, so callers must pass 4-character
        ' strings.
        iFieldCounter = AddMessageField(s_Branch, 4)
        iFieldCounter = AddMessageField(s_POS, 4)
        ' The customer name is sent as given. Unlike the taxpayer name in SetFiscalData, it does
        ' not go through CharSubstitution.
        iFieldCounter = AddMessageField(s_CustomerName, Len(s_CustomerName))
        iFieldCounter = AddMessageField(s_CustomerCRIB, Len(s_CustomerCRIB))
        ' s_NKF and s_NKFAffected go out at their own lengths. Len returns 0 for Nothing, so an
        ' unset string is given a zero length.
        iFieldCounter = AddMessageField(s_NKF, Len(s_NKF))
        iFieldCounter = AddMessageField(s_NKFAffected, Len(s_NKFAffected))

        ' These two empty fields keep the positional layout, so the logo stays in its slot after
        ' them. Removing them would move the logo into a different field.
        tmpString = ""
        iFieldCounter = AddMessageField(tmpString, 0)
        tmpString = ""
        iFieldCounter = AddMessageField(tmpString, 0)

        ' The logo is the tenth field after the command.
        iFieldCounter = AddMessageField(s_Logo, Len(s_Logo))

        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' On failure, s_DocumentNumber keeps the number from whichever method set it last.
        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' The new document's number is kept as text, not parsed.
                s_DocumentNumber = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty reply gives "0", not "", for the document number.
                s_DocumentNumber = "0"
            End If

            iFieldCounter = SUCCESS
        End If

        OpenFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Item Fiscal Document 
    '-----------------------------------------------------
    Public Function ItemFD(ByVal i_Type As UInt16, ByVal s_ExtraDescription_1 As String, _
    ByVal s_ExtraDescription_2 As String, ByVal s_Description As String, ByVal s_ProductCode As String, _
    ByVal l_Quantity As UInt32, ByVal l_UnitPrice As UInt32, ByVal s_Unit As String, _
    ByVal i_Tax As UInt16, ByVal i_DiscountOrSurcharge As UInt16, ByVal l_DiscountOrSurcharge_Amount As UInt32, _
    ByVal l_DiscountOrSurcharge_Percent As UInt32) As UInt32

        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32
        ' The two-character item type, sent as the second field of the frame.
        Dim s_Type As String

        ' Types other than 0 and 1 are sent as "00", the same as type 0.
        Select Case i_Type
            Case 0
                s_Type = "00"
            Case 1
                s_Type = "01"
            Case Else
                s_Type = "00"
        End Select

        ' The type is worked out before the frame is cleared, so the Select Case has no effect on
        ' the DLL's state.
        PurgeMessage()

        ' "A" adds an item line, and twelve fields follow it.
        tmpString = New String("A"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        iFieldCounter = AddMessageField(s_Type, 2)
        ' The text fields go out at their own lengths, in this order: extra description 1, extra
        ' description 2, description and product code.
        iFieldCounter = AddMessageField(s_ExtraDescription_1, Len(s_ExtraDescription_1))
        iFieldCounter = AddMessageField(s_ExtraDescription_2, Len(s_ExtraDescription_2))
        iFieldCounter = AddMessageField(s_Description, Len(s_Description))
        iFieldCounter = AddMessageField(s_ProductCode, Len(s_ProductCode))

        ' Through implicit conversion, numbers go out as plain decimal text with no padding. The
        ' length is recomputed with CStr so it matches; for example, a quantity of 1500 goes out
        ' as "1500", 4 characters.
        tmpString = l_Quantity
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_Quantity)))
        tmpString = l_UnitPrice
        ' Like the quantity, the unit price goes out as unpadded decimal text. A price of 250 is
        ' sent as "250", 3 characters.
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_UnitPrice)))
        ' The unit text sits between the price and the tax field.
        iFieldCounter = AddMessageField(s_Unit, Len(s_Unit))

        tmpString = i_Tax
        ' The tax, the discount-or-surcharge selector and its amount and percent are converted the
        ' same way. Each goes out at the length of its own decimal text.
        iFieldCounter = AddMessageField(tmpString, Len(CStr(i_Tax)))
        tmpString = i_DiscountOrSurcharge
        iFieldCounter = AddMessageField(tmpString, Len(CStr(i_DiscountOrSurcharge)))
        tmpString = l_DiscountOrSurcharge_Amount
        ' An amount of 0 is sent as "0", one character, not as an empty field.
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_DiscountOrSurcharge_Amount)))
        tmpString = l_DiscountOrSurcharge_Percent
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_DiscountOrSurcharge_Percent)))

        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' On success, the reply's only field is the items-sold count.
        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                s_ItemsSold = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty reply field gives "0", the same default SubtotalFD uses for this field.
                s_ItemsSold = "0"
            End If
            iFieldCounter = SUCCESS
        Else
            ' "-1" marks a failed call, distinguishing it from an empty reply, which gives "0".
            s_ItemsSold = "-1"
        End If

        ItemFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Subtotal Fiscal Document 
    '-----------------------------------------------------
    Public Function SubtotalFD(ByVal i_Type As UInt16) As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' "B" requests the subtotal, and the one-digit type is its only argument.
        tmpString = New String("B"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' The length is fixed at 1, so i_Type must be a single digit.
        tmpString = i_Type
        ' The implicit conversion gives, for example, "3" for a type of 3.
        iFieldCounter = AddMessageField(tmpString, 1)

        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' A failed exchange leaves all 23 subtotal fields unchanged.
        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' Field 1 is the exempt amount. Item quantities are not part of this reply.
                l_Exempt = UInt32.Parse(tmpDim)
            Else
                l_Exempt = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                ' From field 2 on, the reply alternates sales amount and tax for each rate, so
                ' rate n sits at fields 2n and 2n + 1.
                l_Sales_1 = UInt32.Parse(tmpDim)
            Else
                l_Sales_1 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 3)
            If lFieldLength > 0 Then
                l_Sales_Tax_1 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_1 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 4)
            If lFieldLength > 0 Then
                l_Sales_2 = UInt32.Parse(tmpDim)
            Else
                l_Sales_2 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 5)
            If lFieldLength > 0 Then
                l_Sales_Tax_2 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_2 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 6)
            If lFieldLength > 0 Then
                l_Sales_3 = UInt32.Parse(tmpDim)
            Else
                l_Sales_3 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 7)
            If lFieldLength > 0 Then
                l_Sales_Tax_3 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_3 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 8)
            If lFieldLength > 0 Then
                l_Sales_4 = UInt32.Parse(tmpDim)
            Else
                l_Sales_4 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 9)
            If lFieldLength > 0 Then
                l_Sales_Tax_4 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_4 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 10)
            If lFieldLength > 0 Then
                l_Sales_5 = UInt32.Parse(tmpDim)
            Else
                l_Sales_5 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 11)
            If lFieldLength > 0 Then
                l_Sales_Tax_5 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_5 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 12)
            If lFieldLength > 0 Then
                l_Sales_6 = UInt32.Parse(tmpDim)
            Else
                l_Sales_6 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 13)
            If lFieldLength > 0 Then
                l_Sales_Tax_6 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_6 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 14)
            If lFieldLength > 0 Then
                l_Sales_7 = UInt32.Parse(tmpDim)
            Else
                l_Sales_7 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 15)
            If lFieldLength > 0 Then
                l_Sales_Tax_7 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_7 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 16)
            If lFieldLength > 0 Then
                l_Sales_8 = UInt32.Parse(tmpDim)
            Else
                l_Sales_8 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 17)
            If lFieldLength > 0 Then
                l_Sales_Tax_8 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_8 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 18)
            If lFieldLength > 0 Then
                l_Sales_9 = UInt32.Parse(tmpDim)
            Else
                l_Sales_9 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 19)
            If lFieldLength > 0 Then
                l_Sales_Tax_9 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_9 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 20)
            If lFieldLength > 0 Then
                l_Sales_10 = UInt32.Parse(tmpDim)
            Else
                l_Sales_10 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 21)
            If lFieldLength > 0 Then
                l_Sales_Tax_10 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_10 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 22)
            If lFieldLength > 0 Then
                ' Field 22 is the document total, which overwrites l_Total.
                l_Total = UInt32.Parse(tmpDim)
            Else
                l_Total = 0
            End If


            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 23)
            If lFieldLength > 0 Then
                ' Field 23 updates s_ItemsSold as text; ItemFD writes the same field.
                s_ItemsSold = Mid(tmpDim, 1, lFieldLength)
            Else
                s_ItemsSold = "0"
            End If


            iFieldCounter = SUCCESS
        End If

        SubtotalFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Discount Fiscal Document 
    '-----------------------------------------------------
    Public Function DiscountFD(ByVal s_Description As String, ByVal l_Amount As UInt32, ByVal l_Percent As UInt32) As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' Discount, surcharge and service charge all use command "C". The second field, "0", "1"
        ' or "2", selects which one applies.
        tmpString = New String("C"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' Selector "0" marks this as a discount.
        tmpString = New String("0"c, 1)
        iFieldCounter = AddMessageField(tmpString, 1)
        iFieldCounter = AddMessageField(s_Description, Len(s_Description))

        ' The amount and the percent are both sent, each at the length of its decimal text. An
        ' amount of 1500 goes out as "1500".
        tmpString = l_Amount
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_Amount)))
        tmpString = l_Percent
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_Percent)))

        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' The reply's only field is the new document total, stored in l_Total.
                l_Total = UInt32.Parse(tmpDim)
            Else
                ' An empty reply field gives a total of 0.
                l_Total = 0
            End If

            iFieldCounter = SUCCESS
        End If

        DiscountFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Surcharge Fiscal Document 
    '-----------------------------------------------------
    Public Function SurchargeFD(ByVal s_Description As String, ByVal l_Amount As UInt32, ByVal l_Percent As UInt32) As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()

        tmpString = New String("C"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' Selector "1" marks this as a surcharge; the rest of the frame matches DiscountFD.
        tmpString = New String("1"c, 1)
        iFieldCounter = AddMessageField(tmpString, 1)
        iFieldCounter = AddMessageField(s_Description, Len(s_Description))

        tmpString = l_Amount
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_Amount)))
        tmpString = l_Percent
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_Percent)))

        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' As in DiscountFD, the updated total replaces l_Total.
                l_Total = UInt32.Parse(tmpDim)
            Else
                l_Total = 0
            End If

            iFieldCounter = SUCCESS
        End If

        SurchargeFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Service Charge Fiscal Document 
    '-----------------------------------------------------
    Public Function ServiceChargeFD(ByVal s_Description As String, ByVal l_Amount As UInt32, ByVal l_Percent As UInt32) As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()

        tmpString = New String("C"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' Selector "2" marks this as a service charge.
        tmpString = New String("2"c, 1)
        iFieldCounter = AddMessageField(tmpString, 1)
        iFieldCounter = AddMessageField(s_Description, Len(s_Description))

        tmpString = l_Amount
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_Amount)))
        tmpString = l_Percent
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_Percent)))

        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' The reply's total replaces l_Total. l_ServiceCharge is filled only by
                ' FiscalDocumentInfo and PrintCopy.
                l_Total = UInt32.Parse(tmpDim)
            Else
                l_Total = 0
            End If

            iFieldCounter = SUCCESS
        End If

        ServiceChargeFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Payment Fiscal Document 
    '-----------------------------------------------------
    Public Function PaymentFD(ByVal i_Type As UInt16, ByVal i_PaymentMethod As UInt16, ByVal s_Description As String, ByVal l_Amount As UInt32) As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32
        ' The two-character payment method code, sent as the third field.
        Dim s_method As String

        ' Method codes 0 to 10 become two-digit strings. Any other value is sent as "00", the same
        ' as code 0.
        Select Case i_PaymentMethod
            Case 0
                s_method = "00" ' CS Cash
            Case 1
                s_method = "01" ' CH Check
            Case 2
                s_method = "02" ' CC Credit Card
            Case 3
                s_method = "03" ' DC Debit Card
            Case 4
                s_method = "04" ' GC Gift Card
            Case 5
                s_method = "05" ' FC Food Card
            Case 6
                s_method = "06" ' TC Telephone Card
            Case 7
                s_method = "07" ' TI ticket
            Case 8
                s_method = "08" ' CO Coupon
            Case 9
                s_method = "09" ' TC Transfer Card 
            Case 10
                s_method = "10" ' OT Others
            Case Else
                s_method = "00" ' CS Cash
        End Select

        PurgeMessage()

        ' "D" records a payment. Four fields follow: type, method, description and amount.
        tmpString = New String("D"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' The length is fixed at 1, so i_Type must be a single digit.
        tmpString = i_Type
        iFieldCounter = AddMessageField(tmpString, 1)
        ' The method code is always sent as two characters.
        iFieldCounter = AddMessageField(s_method, 2)
        iFieldCounter = AddMessageField(s_Description, Len(s_Description))
        ' The amount goes out as unpadded decimal text at its own length.
        tmpString = l_Amount
        iFieldCounter = AddMessageField(tmpString, Len(CStr(l_Amount)))

        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            ' Reply field 1 is the amount still owed and field 2 the change.
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' Both values are parsed as UInt32, so neither can be negative. A value above
                ' 4294967295 throws.
                l_AmountLeftToPay = UInt32.Parse(tmpDim)
            Else
                l_AmountLeftToPay = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                ' Field 2 is the change.
                l_Change = UInt32.Parse(tmpDim)
            Else
                l_Change = 0
            End If

            iFieldCounter = SUCCESS
        End If

        PaymentFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Close Fiscal Document 
    '-----------------------------------------------------
    Public Function CloseFD() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' "E" closes the fiscal document and takes no arguments.
        tmpString = New String("E"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            ' Reply field 1 is the closed document's number and field 2 its total.
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' The closed document's number overwrites s_DocumentNumber, replacing the one
                ' OpenFD set.
                s_DocumentNumber = Mid(tmpDim, 1, lFieldLength)
            Else
                s_DocumentNumber = "0"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                ' The final total overwrites l_Total.
                l_Total = UInt32.Parse(tmpDim)
            Else
                l_Total = 0
            End If

            iFieldCounter = SUCCESS
        End If

        CloseFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Cancel Fiscal Document 
    '-----------------------------------------------------
    Public Function CancelFD() As UInt32
        Dim tmpString As String
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' "F" cancels the document, and no reply fields are read.
        tmpString = New String("F"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' A cancel does not clear s_DocumentNumber, l_Total or the other results. They keep the
        ' values from the last successful calls that wrote them.
        CancelFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Comment Line Fiscal Document 
    '-----------------------------------------------------
    Public Function CommentLineFD(ByVal s_CommentLine As String) As UInt32
        Dim tmpString As String
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' "J" adds a comment line to the open document.
        tmpString = New String("J"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' The comment goes out at its full length, with no trimming or padding.
        iFieldCounter = AddMessageField(s_CommentLine, Len(s_CommentLine))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        CommentLineFD = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Fiscal Document Info 
    '-----------------------------------------------------
    Public Function FiscalDocumentInfo() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' "K" reads back the current document in one reply; fields up to 58 are read here.
        tmpString = New String("K"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' Field 1, the document type, is parsed as a UInt16.
                i_documentType = UInt16.Parse(tmpDim)
            Else
                i_documentType = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                ' Field 2 overwrites s_DocumentNumber with the number reported here.
                s_DocumentNumber = Mid(tmpDim, 1, lFieldLength)
            Else
                s_DocumentNumber = "0"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 3)
            If lFieldLength > 0 Then
                s_Date = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty date or time becomes an all-zero string of 8 or 6 characters, the same
                ' widths SetDateAndTime sends.
                s_Date = "00000000"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 4)
            If lFieldLength > 0 Then
                s_Time = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Time = "000000"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 5)
            If lFieldLength > 0 Then
                ' Field 5 fills the public s_CustomerCRIB, which OpenFD's parameter of the same
                ' name does not update.
                s_CustomerCRIB = Mid(tmpDim, 1, lFieldLength)
            Else
                s_CustomerCRIB = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 6)
            If lFieldLength > 0 Then
                s_Branch = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty branch or POS becomes "0000", matching the 4-character width OpenFD
                ' sends.
                s_Branch = "0000"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 7)
            If lFieldLength > 0 Then
                s_POS = Mid(tmpDim, 1, lFieldLength)
            Else
                s_POS = "0000"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 8)
            If lFieldLength > 0 Then
                ' Fields 8 and 9 fill s_NKF and s_NKFAffected, each "" when empty.
                s_NKF = Mid(tmpDim, 1, lFieldLength)
            Else
                s_NKF = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 9)
            If lFieldLength > 0 Then
                s_NKFAffected = Mid(tmpDim, 1, lFieldLength)
            Else
                s_NKFAffected = ""
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 10)
            If lFieldLength > 0 Then
                ' Field 10 is the document total, and field 11 the total tax.
                l_Total = UInt32.Parse(tmpDim)
            Else
                l_Total = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 11)
            If lFieldLength > 0 Then
                l_TotalTax = UInt32.Parse(tmpDim)
            Else
                l_TotalTax = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 12)
            If lFieldLength > 0 Then
                l_Exempt = UInt32.Parse(tmpDim)
            Else
                l_Exempt = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 13)
            If lFieldLength > 0 Then
                ' Field 13 is the exempt item count. Apart from PrintCopy, this is the only place
                ' it comes from.
                l_ExemptItemQty = UInt32.Parse(tmpDim)
            Else
                l_ExemptItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 14)
            If lFieldLength > 0 Then
                ' From field 14 on, each rate takes three consecutive fields: sales, tax and item
                ' quantity. Rate n therefore starts at field 3n + 11, so rate 1 starts at 14 and
                ' rate 5 at 26.
                l_Sales_1 = UInt32.Parse(tmpDim)
            Else
                l_Sales_1 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 15)
            If lFieldLength > 0 Then
                l_Sales_Tax_1 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_1 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 16)
            If lFieldLength > 0 Then
                l_Tax1_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax1_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 17)
            If lFieldLength > 0 Then
                l_Sales_2 = UInt32.Parse(tmpDim)
            Else
                l_Sales_2 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 18)
            If lFieldLength > 0 Then
                l_Sales_Tax_2 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_2 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 19)
            If lFieldLength > 0 Then
                l_Tax2_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax2_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 20)
            If lFieldLength > 0 Then
                l_Sales_3 = UInt32.Parse(tmpDim)
            Else
                l_Sales_3 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 21)
            If lFieldLength > 0 Then
                l_Sales_Tax_3 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_3 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 22)
            If lFieldLength > 0 Then
                l_Tax3_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax3_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 23)
            If lFieldLength > 0 Then
                l_Sales_4 = UInt32.Parse(tmpDim)
            Else
                l_Sales_4 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 24)
            If lFieldLength > 0 Then
                l_Sales_Tax_4 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_4 = 0
            End If


            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 25)
            If lFieldLength > 0 Then
                l_Tax4_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax4_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 26)
            If lFieldLength > 0 Then
                l_Sales_5 = UInt32.Parse(tmpDim)
            Else
                l_Sales_5 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 27)
            If lFieldLength > 0 Then
                l_Sales_Tax_5 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_5 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 28)
            If lFieldLength > 0 Then
                l_Tax5_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax5_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 29)
            If lFieldLength > 0 Then
                l_Sales_6 = UInt32.Parse(tmpDim)
            Else
                l_Sales_6 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 30)
            If lFieldLength > 0 Then
                l_Sales_Tax_6 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_6 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 31)
            If lFieldLength > 0 Then
                l_Tax6_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax6_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 32)
            If lFieldLength > 0 Then
                l_Sales_7 = UInt32.Parse(tmpDim)
            Else
                l_Sales_7 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 33)
            If lFieldLength > 0 Then
                l_Sales_Tax_7 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_7 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 34)
            If lFieldLength > 0 Then
                l_Tax7_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax7_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 35)
            If lFieldLength > 0 Then
                l_Sales_8 = UInt32.Parse(tmpDim)
            Else
                l_Sales_8 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 36)
            If lFieldLength > 0 Then
                l_Sales_Tax_8 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_8 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 37)
            If lFieldLength > 0 Then
                l_Tax8_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax8_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 38)
            If lFieldLength > 0 Then
                l_Sales_9 = UInt32.Parse(tmpDim)
            Else
                l_Sales_9 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 39)
            If lFieldLength > 0 Then
                l_Sales_Tax_9 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_9 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 40)
            If lFieldLength > 0 Then
                l_Tax9_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax9_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 41)
            If lFieldLength > 0 Then
                l_Sales_10 = UInt32.Parse(tmpDim)
            Else
                l_Sales_10 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 42)
            If lFieldLength > 0 Then
                l_Sales_Tax_10 = UInt32.Parse(tmpDim)
            Else
                l_Sales_Tax_10 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 43)
            If lFieldLength > 0 Then
                l_Tax10_ItemQty = UInt32.Parse(tmpDim)
            Else
                l_Tax10_ItemQty = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 44)
            If lFieldLength > 0 Then
                ' Fields 44 to 46 hold the discount, the donation and the service charge.
                l_Discount = UInt32.Parse(tmpDim)
            Else
                l_Discount = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 45)
            If lFieldLength > 0 Then
                l_Donation = UInt32.Parse(tmpDim)
            Else
                l_Donation = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 46)
            If lFieldLength > 0 Then
                l_ServiceCharge = UInt32.Parse(tmpDim)
            Else
                l_ServiceCharge = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 47)
            If lFieldLength > 0 Then
                ' Fields 47 to 56 fill the ten payment amounts in order.
                l_Payment_1 = UInt32.Parse(tmpDim)
            Else
                l_Payment_1 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 48)
            If lFieldLength > 0 Then
                l_Payment_2 = UInt32.Parse(tmpDim)
            Else
                l_Payment_2 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 49)
            If lFieldLength > 0 Then
                l_Payment_3 = UInt32.Parse(tmpDim)
            Else
                l_Payment_3 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 50)
            If lFieldLength > 0 Then
                l_Payment_4 = UInt32.Parse(tmpDim)
            Else
                l_Payment_4 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 51)
            If lFieldLength > 0 Then
                l_Payment_5 = UInt32.Parse(tmpDim)
            Else
                l_Payment_5 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 52)
            If lFieldLength > 0 Then
                l_Payment_6 = UInt32.Parse(tmpDim)
            Else
                l_Payment_6 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 53)
            If lFieldLength > 0 Then
                l_Payment_7 = UInt32.Parse(tmpDim)
            Else
                l_Payment_7 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 54)
            If lFieldLength > 0 Then
                l_Payment_8 = UInt32.Parse(tmpDim)
            Else
                l_Payment_8 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 55)
            If lFieldLength > 0 Then
                l_Payment_9 = UInt32.Parse(tmpDim)
            Else
                l_Payment_9 = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 56)
            If lFieldLength > 0 Then
                l_Payment_10 = UInt32.Parse(tmpDim)
            Else
                l_Payment_10 = 0
            End If

            tmpDim = Space(200)
            ' Field 57 is skipped; l_DocumentCanceled comes from field 58.
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 58)
            If lFieldLength > 0 Then
                l_DocumentCanceled = UInt32.Parse(tmpDim)
            Else
                l_DocumentCanceled = 0
            End If

            iFieldCounter = SUCCESS
        End If

        FiscalDocumentInfo = iFieldCounter
    End Function

    '--------------------"Not Fiscal Document Methods"-----------------------
    '-----------------------------------------------------
    'Implementacion del Metodo Open Not Fiscal Document 
    '-----------------------------------------------------
    Public Function OpenNotFiscalDocument() As UInt32
        Dim tmpString As String
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' The backtick opens a non-fiscal document and takes no arguments.
        tmpString = New String("`"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' No reply fields are read.
        OpenNotFiscalDocument = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Print Line Not Fiscal Document 
    '-----------------------------------------------------
    Public Function PrintLine(ByVal s_Line As String) As UInt32
        Dim tmpString As String
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' "a" prints one line inside the open non-fiscal document.
        tmpString = New String("a"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        ' The line is sent at its full length with no trimming or padding here.
        iFieldCounter = AddMessageField(s_Line, Len(s_Line))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        PrintLine = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Close Not Fiscal Document 
    '-----------------------------------------------------
    Public Function CloseNotFiscalDocument() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()

        ' "b" closes the non-fiscal document.
        tmpString = New String("b"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' The number goes to s_DocumentNumber_NFD, kept as text.
                s_DocumentNumber_NFD = Mid(tmpDim, 1, lFieldLength)
            Else
                s_DocumentNumber_NFD = "0"
            End If

            iFieldCounter = SUCCESS
        End If

        CloseNotFiscalDocument = iFieldCounter
    End Function

    '--------------------"Reports Methods"-----------------------
    '-----------------------------------------------------
    'Implementacion del Metodo: ZReport 
    '-----------------------------------------------------
    Public Function ZReport(ByVal i_mode As UInt16) As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' "p" runs the Z report, and i_mode is its only argument.
        tmpString = New String("p"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))


        ' i_mode goes out as its decimal text, with the length recomputed by CStr.
        tmpString = i_mode
        ' The mode is sent at the length of its text, so a mode of 10 goes out as two characters.
        iFieldCounter = AddMessageField(tmpString, Len(CStr(i_mode)))


        SendSerialMessage()
        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' On failure, l_ZReportNumber keeps its previous value.
        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' Unlike most numeric fields, this one is cut to its reported length before
                ' parsing.
                l_ZReportNumber = UInt32.Parse(Mid(tmpDim, 1, lFieldLength))
            Else
                l_ZReportNumber = 0
            End If

            iFieldCounter = SUCCESS
        End If

        ZReport = iFieldCounter
    End Function


    '-----------------------------------------------------
    'Implementacion del Metodo X Report 
    '-----------------------------------------------------
    Public Function XReport() As UInt32
        Dim tmpString As String
        Dim iFieldCounter As UInt32

        PurgeMessage()
        ' "q" runs the X report. It takes no arguments, and no reply fields are read here.
        tmpString = New String("q"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))
        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        XReport = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Fiscal Memory Report By Date 
    '-----------------------------------------------------
    Public Function FiscalMemoryReportByDate(ByVal s_InitialDate As String,
                                              ByVal s_FinalDate As String) As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32
        ' The number of report parts the printer announces. As a UInt16, it can be at most 65535.
        Dim lTotalReports As UInt16
        Dim i As UInt16

        PurgeMessage()
        ' "t" starts the fiscal memory report; mode "2" and the two dates follow it.
        tmpString = New String("t"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))

        tmpString = New String("2"c, 1)             'Mode
        iFieldCounter = AddMessageField(tmpString, 1)

        ' Both dates are sent at their own length, with no fixed width.
        iFieldCounter = AddMessageField(s_InitialDate, Len(s_InitialDate))
        iFieldCounter = AddMessageField(s_FinalDate, Len(s_FinalDate))

        SendSerialMessage()
        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        ' The count of follow-up frames comes only from a successful first reply.
        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' A count above 65535 throws OverflowException from UInt16.Parse.
                lTotalReports = UInt16.Parse(Mid(tmpDim, 1, lFieldLength))
            Else
                lTotalReports = 0
            End If

            ' With a count of 0 the loop is skipped, but "w" is still sent.
            For i = 1 To lTotalReports
                ' Each pass sends a bare "v" frame. For a count of 3 the method makes five
                ' exchanges in all: "t", three "v" frames and "w".
                PurgeMessage()
                tmpString = New String("v"c, 1)
                iFieldCounter = AddMessageField(tmpString, Len(tmpString))
                SendSerialMessage()
                Do
                    iFieldCounter = GetCommunicationState()
                Loop While iFieldCounter = PORT_BUSY
                ' This error is overwritten on the next pass and is not checked.
                iFieldCounter = GetLastCommError()
            Next

            ' "w" is sent last, after every "v" frame.
            PurgeMessage()
            tmpString = New String("w"c, 1)
            iFieldCounter = AddMessageField(tmpString, Len(tmpString))
            SendSerialMessage()
            Do
                iFieldCounter = GetCommunicationState()
            Loop While iFieldCounter = PORT_BUSY
            ' This error, from the "w" frame, becomes the method's result.
            iFieldCounter = GetLastCommError()

        End If

        ' If the opening "t" exchange failed, no "v" or "w" frame is sent and that error is
        ' returned.
        FiscalMemoryReportByDate = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Fiscal Memory Report By Z Number 
    '-----------------------------------------------------
    Public Function FiscalMemoryReportByZNumber(ByVal i_InitialZNumber As UInt16, _
                                           ByVal i_FinalZNumber As UInt16) As UInt32
        ' This follows the same sequence as FiscalMemoryReportByDate, but opens with "u" and sends
        ' the two Z numbers as decimal text instead of a mode and dates. As there, only the error
        ' of the final "w" frame is returned.
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32
        Dim lTotalReports As UInt16
        Dim i As UInt16

        PurgeMessage()
        ' "u" starts the report by Z number.
        tmpString = New String("u"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))

        tmpString = i_InitialZNumber
        ' Each Z number goes out as unpadded decimal text, so 15 is sent as "15", 2 characters.
        iFieldCounter = AddMessageField(tmpString, Len(CStr(i_InitialZNumber)))

        tmpString = i_FinalZNumber
        iFieldCounter = AddMessageField(tmpString, Len(CStr(i_FinalZNumber)))

        SendSerialMessage()
        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY
        iFieldCounter = GetLastCommError()

        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' The count is cut to its reported length before parsing, as in
                ' FiscalMemoryReportByDate.
                lTotalReports = UInt16.Parse(Mid(tmpDim, 1, lFieldLength))
            Else
                lTotalReports = 0
            End If

            ' With a count of 0 the loop body never runs, but "w" below is still sent.
            For i = 1 To lTotalReports
                PurgeMessage()
                tmpString = New String("v"c, 1)
                iFieldCounter = AddMessageField(tmpString, Len(tmpString))
                SendSerialMessage()
                Do
                    iFieldCounter = GetCommunicationState()
                Loop While iFieldCounter = PORT_BUSY
                iFieldCounter = GetLastCommError()
            Next

            PurgeMessage()
            tmpString = New String("w"c, 1)
            iFieldCounter = AddMessageField(tmpString, Len(tmpString))
            SendSerialMessage()
            Do
                iFieldCounter = GetCommunicationState()
            Loop While iFieldCounter = PORT_BUSY
            ' When the opening exchange succeeded, this "w" error is the method's result.
            iFieldCounter = GetLastCommError()

        End If

        FiscalMemoryReportByZNumber = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo Print Copy 
    '-----------------------------------------------------
    Public Function PrintCopy(ByVal i_mode As UInt16, ByVal i_udocumentType As UInt16, ByVal i_documentNumber As UInt16) As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32

        ' The two-character code sent as the third field of the frame.
        Dim s_documentType As String

        ' Unlisted types, including 0 and 9, fall back to "01".
        Select Case i_udocumentType
            ' Types 1 to 8, 10, 20 and 21 are sent as their own two-digit text.
            Case 1  'Product Ticket
                s_documentType = "01"
            Case 2  'Cash Close
                s_documentType = "02"
            Case 3  'Take Away
                s_documentType = "03"
            Case 4  'Check Despacha
                s_documentType = "04"
            Case 5  'Check Salado
                s_documentType = "05"
            Case 6  'Check Refrigerador
                s_documentType = "06"
            Case 7  'Return of Merchandise
                s_documentType = "07"
            Case 8  'Wire transfer
                s_documentType = "08"
            Case 10 'Fiscal Document
                s_documentType = "10"
            Case 20 'Invoice Final Consumer
                s_documentType = "20"
            Case 21 'Invoice Fiscal Credit
                s_documentType = "21"
            Case Else
                s_documentType = "01"
        End Select

        PurgeMessage()
        ' The command byte is built from its code with Chr, which maps codes above 127 through the
        ' system's ANSI code page.
        tmpString = Chr(&HA8)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))

        tmpString = i_mode
        ' The mode follows as unpadded decimal text.
        iFieldCounter = AddMessageField(tmpString, Len(CStr(i_mode)))

        iFieldCounter = AddMessageField(s_documentType, Len(s_documentType))

        ' The document number is a UInt16, so copies can only be requested for numbers up to
        ' 65535.
        tmpString = i_documentNumber
        ' The document number is sent at the length of its decimal text, so 42 goes out as "42".
        iFieldCounter = AddMessageField(tmpString, Len(CStr(i_documentNumber)))

        SendSerialMessage()

        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' A failed exchange leaves every result field unchanged.
        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' This writes the public i_documentType field, since the parameter here is named
                ' i_udocumentType.
                i_documentType = UInt16.Parse(tmpDim)
            Else
                i_documentType = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                ' Field 2 overwrites s_DocumentNumber.
                s_DocumentNumber = Mid(tmpDim, 1, lFieldLength)
            Else
                s_DocumentNumber = "0"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 3)
            If lFieldLength > 0 Then
                ' Field 3 is the date; an empty field gives "00000000".
                s_Date = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Date = "00000000"
            End If

            ' A type-10 reply is read only up to field 3, so s_Time and all the totals keep their
            ' earlier values in that case. For every other type, fields 4 to 58 follow the
            ' FiscalDocumentInfo layout, with field 57 skipped here too.
            If i_documentType <> 10 Then

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 4)
                If lFieldLength > 0 Then
                    ' From here on, the reply follows the FiscalDocumentInfo layout field for
                    ' field.
                    s_Time = Mid(tmpDim, 1, lFieldLength)
                Else
                    s_Time = "000000"
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 5)
                If lFieldLength > 0 Then
                    s_CustomerCRIB = Mid(tmpDim, 1, lFieldLength)
                Else
                    s_CustomerCRIB = ""
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 6)
                If lFieldLength > 0 Then
                    s_Branch = Mid(tmpDim, 1, lFieldLength)
                Else
                    s_Branch = "0000"
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 7)
                If lFieldLength > 0 Then
                    s_POS = Mid(tmpDim, 1, lFieldLength)
                Else
                    s_POS = "0000"
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 8)
                If lFieldLength > 0 Then
                    s_NKF = Mid(tmpDim, 1, lFieldLength)
                Else
                    s_NKF = ""
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 9)
                If lFieldLength > 0 Then
                    s_NKFAffected = Mid(tmpDim, 1, lFieldLength)
                Else
                    s_NKFAffected = ""
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 10)
                If lFieldLength > 0 Then
                    ' As in FiscalDocumentInfo, field 10 overwrites l_Total.
                    l_Total = UInt32.Parse(tmpDim)
                Else
                    l_Total = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 11)
                If lFieldLength > 0 Then
                    l_TotalTax = UInt32.Parse(tmpDim)
                Else
                    l_TotalTax = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 12)
                If lFieldLength > 0 Then
                    l_Exempt = UInt32.Parse(tmpDim)
                Else
                    l_Exempt = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 13)
                If lFieldLength > 0 Then
                    l_ExemptItemQty = UInt32.Parse(tmpDim)
                Else
                    l_ExemptItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 14)
                If lFieldLength > 0 Then
                    ' Rate n again starts at field 3n + 11, so rate 1 begins at field 14.
                    l_Sales_1 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_1 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 15)
                If lFieldLength > 0 Then
                    l_Sales_Tax_1 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_1 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 16)
                If lFieldLength > 0 Then
                    l_Tax1_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax1_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 17)
                If lFieldLength > 0 Then
                    l_Sales_2 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_2 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 18)
                If lFieldLength > 0 Then
                    l_Sales_Tax_2 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_2 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 19)
                If lFieldLength > 0 Then
                    l_Tax2_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax2_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 20)
                If lFieldLength > 0 Then
                    l_Sales_3 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_3 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 21)
                If lFieldLength > 0 Then
                    l_Sales_Tax_3 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_3 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 22)
                If lFieldLength > 0 Then
                    l_Tax3_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax3_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 23)
                If lFieldLength > 0 Then
                    l_Sales_4 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_4 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 24)
                If lFieldLength > 0 Then
                    l_Sales_Tax_4 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_4 = 0
                End If


                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 25)
                If lFieldLength > 0 Then
                    l_Tax4_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax4_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 26)
                If lFieldLength > 0 Then
                    l_Sales_5 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_5 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 27)
                If lFieldLength > 0 Then
                    l_Sales_Tax_5 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_5 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 28)
                If lFieldLength > 0 Then
                    l_Tax5_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax5_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 29)
                If lFieldLength > 0 Then
                    l_Sales_6 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_6 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 30)
                If lFieldLength > 0 Then
                    l_Sales_Tax_6 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_6 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 31)
                If lFieldLength > 0 Then
                    l_Tax6_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax6_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 32)
                If lFieldLength > 0 Then
                    l_Sales_7 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_7 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 33)
                If lFieldLength > 0 Then
                    l_Sales_Tax_7 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_7 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 34)
                If lFieldLength > 0 Then
                    l_Tax7_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax7_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 35)
                If lFieldLength > 0 Then
                    l_Sales_8 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_8 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 36)
                If lFieldLength > 0 Then
                    l_Sales_Tax_8 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_8 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 37)
                If lFieldLength > 0 Then
                    l_Tax8_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax8_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 38)
                If lFieldLength > 0 Then
                    l_Sales_9 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_9 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 39)
                If lFieldLength > 0 Then
                    l_Sales_Tax_9 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_9 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 40)
                If lFieldLength > 0 Then
                    l_Tax9_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax9_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 41)
                If lFieldLength > 0 Then
                    l_Sales_10 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_10 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 42)
                If lFieldLength > 0 Then
                    l_Sales_Tax_10 = UInt32.Parse(tmpDim)
                Else
                    l_Sales_Tax_10 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 43)
                If lFieldLength > 0 Then
                    l_Tax10_ItemQty = UInt32.Parse(tmpDim)
                Else
                    l_Tax10_ItemQty = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 44)
                If lFieldLength > 0 Then
                    ' The discount, donation and service charge come from fields 44 to 46.
                    l_Discount = UInt32.Parse(tmpDim)
                Else
                    l_Discount = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 45)
                If lFieldLength > 0 Then
                    l_Donation = UInt32.Parse(tmpDim)
                Else
                    l_Donation = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 46)
                If lFieldLength > 0 Then
                    l_ServiceCharge = UInt32.Parse(tmpDim)
                Else
                    l_ServiceCharge = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 47)
                If lFieldLength > 0 Then
                    ' Payments 1 to 10 come from fields 47 to 56.
                    l_Payment_1 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_1 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 48)
                If lFieldLength > 0 Then
                    l_Payment_2 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_2 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 49)
                If lFieldLength > 0 Then
                    l_Payment_3 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_3 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 50)
                If lFieldLength > 0 Then
                    l_Payment_4 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_4 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 51)
                If lFieldLength > 0 Then
                    l_Payment_5 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_5 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 52)
                If lFieldLength > 0 Then
                    l_Payment_6 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_6 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 53)
                If lFieldLength > 0 Then
                    l_Payment_7 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_7 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 54)
                If lFieldLength > 0 Then
                    l_Payment_8 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_8 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 55)
                If lFieldLength > 0 Then
                    l_Payment_9 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_9 = 0
                End If

                tmpDim = Space(200)
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 56)
                If lFieldLength > 0 Then
                    l_Payment_10 = UInt32.Parse(tmpDim)
                Else
                    l_Payment_10 = 0
                End If

                tmpDim = Space(200)
                ' Field 58 fills l_DocumentCanceled, and field 57 is skipped here as well.
                iFieldCounter = GetMessageField(tmpDim, lFieldLength, 58)
                If lFieldLength > 0 Then
                    l_DocumentCanceled = UInt32.Parse(tmpDim)
                Else
                    l_DocumentCanceled = 0
                End If

            End If

            ' Success is returned for both the short type-10 read and the full read.
            iFieldCounter = SUCCESS
        End If

        PrintCopy = iFieldCounter
    End Function

    '-----------------------------------------------------
    'Implementacion del Metodo: Fiscal Period Information 
    '-----------------------------------------------------
    Public Function FiscalPeriodInformation() As UInt32
        Dim tmpString As String
        Dim tmpDim As String
        Dim lFieldLength As UInt32
        Dim iFieldCounter As UInt32


        PurgeMessage()
        ' "r" requests the fiscal period data, and the command byte is the only field sent.
        tmpString = New String("r"c, 1)
        iFieldCounter = AddMessageField(tmpString, Len(tmpString))         'Report type
        SendSerialMessage()
        Do
            iFieldCounter = GetCommunicationState()
        Loop While iFieldCounter = PORT_BUSY

        iFieldCounter = GetLastCommError()

        ' On failure, none of the 48 fields is read.
        If iFieldCounter = SUCCESS Then
            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 1)
            If lFieldLength > 0 Then
                ' This overwrites the same l_ZReportNumber that ZReport sets.
                l_ZReportNumber = UInt32.Parse(tmpDim)
            Else
                l_ZReportNumber = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 2)
            If lFieldLength > 0 Then
                ' Field 2 overwrites s_Date, the same field GetDateAndTime and FiscalDocumentInfo
                ' use.
                s_Date = Mid(tmpDim, 1, lFieldLength)
            Else
                s_Date = "00000000"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 3)
            If lFieldLength > 0 Then
                ' Field 3 opens the first block of eleven values: a total, then ten per-rate
                ' amounts.
                l_Total_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_Total_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 4)
            If lFieldLength > 0 Then
                l_TotalTax1_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax1_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 5)
            If lFieldLength > 0 Then
                l_TotalTax2_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax2_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 6)
            If lFieldLength > 0 Then
                l_TotalTax3_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax3_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 7)
            If lFieldLength > 0 Then
                l_TotalTax4_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax4_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 8)
            If lFieldLength > 0 Then
                l_TotalTax5_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax5_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 9)
            If lFieldLength > 0 Then
                l_TotalTax6_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax6_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 10)
            If lFieldLength > 0 Then
                l_TotalTax7_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax7_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 11)
            If lFieldLength > 0 Then
                l_TotalTax8_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax8_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 12)
            If lFieldLength > 0 Then
                l_TotalTax9_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax9_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 13)
            If lFieldLength > 0 Then
                l_TotalTax10_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax10_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 14)
            If lFieldLength > 0 Then
                ' Field 14 opens the second block.
                l_Total_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_Total_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 15)
            If lFieldLength > 0 Then
                l_TotalTax1_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax1_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 16)
            If lFieldLength > 0 Then
                l_TotalTax2_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax2_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 17)
            If lFieldLength > 0 Then
                l_TotalTax3_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax3_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 18)
            If lFieldLength > 0 Then
                l_TotalTax4_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax4_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 19)
            If lFieldLength > 0 Then
                l_TotalTax5_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax5_InvoiceFiscalCredit = 0
            End If


            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 20)
            If lFieldLength > 0 Then
                l_TotalTax6_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax6_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 21)
            If lFieldLength > 0 Then
                l_TotalTax7_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax7_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 22)
            If lFieldLength > 0 Then
                l_TotalTax8_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax8_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 23)
            If lFieldLength > 0 Then
                l_TotalTax9_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax9_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 24)
            If lFieldLength > 0 Then
                l_TotalTax10_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax10_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 25)
            If lFieldLength > 0 Then
                ' Field 25 opens the third block.
                l_Total_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_Total_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 26)
            If lFieldLength > 0 Then
                l_TotalTax1_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax1_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 27)
            If lFieldLength > 0 Then
                l_TotalTax2_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax2_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 28)
            If lFieldLength > 0 Then
                l_TotalTax3_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax3_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 29)
            If lFieldLength > 0 Then
                l_TotalTax4_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax4_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 30)
            If lFieldLength > 0 Then
                l_TotalTax5_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax5_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 31)
            If lFieldLength > 0 Then
                l_TotalTax6_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax6_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 32)
            If lFieldLength > 0 Then
                l_TotalTax7_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax7_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 33)
            If lFieldLength > 0 Then
                l_TotalTax8_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax8_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 34)
            If lFieldLength > 0 Then
                l_TotalTax9_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax9_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 35)
            If lFieldLength > 0 Then
                l_TotalTax10_CN_InvoiceFinalConsumer = UInt32.Parse(tmpDim)
            Else
                l_TotalTax10_CN_InvoiceFinalConsumer = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 36)
            If lFieldLength > 0 Then
                ' Field 36 opens the fourth block, which runs to field 46.
                l_Total_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_Total_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 37)
            If lFieldLength > 0 Then
                l_TotalTax1_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax1_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 38)
            If lFieldLength > 0 Then
                l_TotalTax2_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax2_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 39)
            If lFieldLength > 0 Then
                l_TotalTax3_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax3_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 40)
            If lFieldLength > 0 Then
                l_TotalTax4_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax4_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 41)
            If lFieldLength > 0 Then
                l_TotalTax5_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax5_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 42)
            If lFieldLength > 0 Then
                l_TotalTax6_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax6_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 43)
            If lFieldLength > 0 Then
                l_TotalTax7_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax7_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 44)
            If lFieldLength > 0 Then
                l_TotalTax8_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax8_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 45)
            If lFieldLength > 0 Then
                l_TotalTax9_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax9_CN_InvoiceFiscalCredit = 0
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 46)
            If lFieldLength > 0 Then
                l_TotalTax10_CN_InvoiceFiscalCredit = UInt32.Parse(tmpDim)
            Else
                l_TotalTax10_CN_InvoiceFiscalCredit = 0
            End If


            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 47)
            If lFieldLength > 0 Then
                s_Initial_NKK = Mid(tmpDim, 1, lFieldLength)
            Else
                ' An empty field gives "0", not "".
                s_Initial_NKK = "0"
            End If

            tmpDim = Space(200)
            iFieldCounter = GetMessageField(tmpDim, lFieldLength, 48)
            If lFieldLength > 0 Then
                ' Field 48 is the last one read.
                l_CanceledDocuments = UInt32.Parse(tmpDim)
            Else
                l_CanceledDocuments = 0
            End If

            iFieldCounter = SUCCESS
        End If

        FiscalPeriodInformation = iFieldCounter
    End Function

#End Region

End Class
