using System;
using System.IO;

namespace FiscalCLRenlalorDLL.Example
{
    /// <summary>
    /// Loads the stored document record in the file named on the command line and prints the date
    /// of its reference invoice.
    /// </summary>
    internal static class Program
    {
        private static void Main(string[] args)
        {
            var doc = new DocVars();
            doc.LoadArray(File.ReadAllBytes(args[0]), 0);
            Console.WriteLine(doc.OpenDocFechaFacturaReferencia.ToString("yyyy-MM-dd HH:mm:ss"));
        }
    }
}
