/*
 * Decodes a fixed-layout binary record of document data into the fields of DocVars, and declares
 * delegate types whose signatures take pointers, port settings and uint-encoded dates. A caller
 * creates a DocVars and calls LoadArray with a buffer and a start offset. LoadArray fills every
 * field from a set byte position after that offset. Text fields stay raw byte arrays, numbers are
 * read with BitConverter, and dates go through RenlalorUtiles.TacoFechaConvert. The delegates hold
 * no state and do not use DocVars.
 */
using System;
using System.Runtime.InteropServices;

namespace FiscalCLRenlalorDLL
{
    /// <summary>
    /// Holds one decoded document record. LoadArray sets all of its fields, and each call
    /// overwrites the values from the previous call.
    /// </summary>
    internal class DocVars
    {
        private byte OpenDocTipoDocumento;
        /// <summary>
        /// These arrays are raw bytes, not decoded text, and their Length sets how many bytes
        /// LoadArray copies. The offsets in LoadArray are fixed numbers, so resizing an array would
        /// not move the fields that follow it.
        /// </summary>
        private byte[] OpenDocRazonSocialComprador = new byte[101];
        private byte[] OpenDocRucComprador = new byte[21];
        private uint OpenDocNumeroFacturaReferencia;
        private byte[] OpenDocSerialFiscalReferencia = new byte[14];
        /// <summary>
        /// This is the only public field; the others are reachable only inside the class.
        /// </summary>
        public DateTime OpenDocFechaFacturaReferencia;
        private DateTime OpenDocFechaDocumento;
        private uint OpenDocNumerodocumento;

        private uint DocVarsNumeroDocumento;
        private DateTime DocVarsFechaDocumento;
        private uint DocVarsNumeroItemsDocumento;
        private byte FormaPago;
        private double ValorPago;
        private double SaldoPago;
        private double DiscPorc;
        private double DiscValue;
        private double ResDocSubtotalDocumento;
        private double ResDocTotalGeneralDocumento;
        private double TotalDescuentoDocumento;

        private double TaxStructTotalExcento;
        private double TaxStruct_7;
        private double TaxStruct_10;
        private double TaxStruct_15;
        private double TaxStruct_x;

        private double TotalPagosEfectivo;
        private uint NumPagosEfectivo;

        private double TotalPagosTDebito;
        private uint NumPagosTDebito;

        private double TotalPagosTCredito;
        private uint NumPagosTCredito;

        private double TotalPagosCheque;
        private uint NumPagosCheque;

        private double TotalPagosClubes;
        private uint NumPagosClubes;

        private double TotalPagoBonos;
        private uint NumPagosBonos;

        private double TotalPagoCertificados;
        private uint NumPagosCertificados;

        private double TotalPagosNCredito;
        private uint NumPagosNCredito;

        private double TotalPagosOtros2;
        private uint NumPagosOtros2;

        private double TotalPagosOtros3;
        private uint NumPagosOtros3;

        private double Total7PorCiento;
        private double Total10PorCiento;
        private double Total15PorCiento;
        private double TotalXPorCiento;

        /// <summary>
        /// The buffer must hold at least offset + 424 bytes. If it is shorter, a BitConverter or
        /// Array.Copy call throws, and the fields assigned before that read keep their new values,
        /// so the object is left partly loaded. Numbers are read in the host's byte order.
        /// </summary>
        public void LoadArray(byte[] buf, int offset)
        {
            OpenDocTipoDocumento = buf[offset];
            Array.Copy(buf, 1 + offset, OpenDocRazonSocialComprador, 0, OpenDocRazonSocialComprador.Length);
            // The first array takes bytes 1 to 101, so 102 follows it directly. This array takes
            // 102 to 122, leaving byte 123 unread before the uint at 124.
            Array.Copy(buf, 102 + offset, OpenDocRucComprador, 0, OpenDocRucComprador.Length);
            OpenDocNumeroFacturaReferencia = BitConverter.ToUInt32(buf, 124 + offset);
            // The date arrives as a 4-byte uint at 128 and is turned into a DateTime by
            // RenlalorUtiles.TacoFechaConvert, as are the other two dates.
            OpenDocFechaFacturaReferencia = RenlalorUtiles.TacoFechaConvert(BitConverter.ToUInt32(buf, 128 + offset));
            Array.Copy(buf, 132 + offset, OpenDocSerialFiscalReferencia, 0, OpenDocSerialFiscalReferencia.Length);
            // Bytes 146-147 are not read, so no field takes them.
            OpenDocFechaDocumento = RenlalorUtiles.TacoFechaConvert(BitConverter.ToUInt32(buf, 148 + offset));
            OpenDocNumerodocumento = BitConverter.ToUInt32(buf, 152 + offset);
            DocVarsNumeroDocumento = BitConverter.ToUInt32(buf, 156 + offset);
            DocVarsFechaDocumento = RenlalorUtiles.TacoFechaConvert(BitConverter.ToUInt32(buf, 160 + offset));
            DocVarsNumeroItemsDocumento = BitConverter.ToUInt32(buf, 164 + offset);
            // FormaPago is a single byte at 168. Bytes 169 to 175 are not read, so the doubles
            // start at 176.
            FormaPago = buf[168 + offset];
            ValorPago = BitConverter.ToDouble(buf, 176 + offset);
            SaldoPago = BitConverter.ToDouble(buf, 184 + offset);
            DiscPorc = BitConverter.ToDouble(buf, 192 + offset);
            DiscValue = BitConverter.ToDouble(buf, 200 + offset);
            ResDocSubtotalDocumento = BitConverter.ToDouble(buf, 208 + offset);
            ResDocTotalGeneralDocumento = BitConverter.ToDouble(buf, 216 + offset);
            TotalDescuentoDocumento = BitConverter.ToDouble(buf, 224 + offset);

            TaxStructTotalExcento = BitConverter.ToDouble(buf, 232 + offset);
            TaxStruct_7 = BitConverter.ToDouble(buf, 240 + offset);
            TaxStruct_10 = BitConverter.ToDouble(buf, 248 + offset);
            TaxStruct_15 = BitConverter.ToDouble(buf, 256 + offset);
            TaxStruct_x = BitConverter.ToDouble(buf, 264 + offset);

            // The ten payment totals sit together as doubles at 272 through 351, and their ten
            // counts follow as a separate block. The buffer does not interleave them as the field
            // declarations do.
            TotalPagosEfectivo = BitConverter.ToDouble(buf, 272 + offset);
            TotalPagosTDebito = BitConverter.ToDouble(buf, 280 + offset);
            TotalPagosTCredito = BitConverter.ToDouble(buf, 288 + offset);
            TotalPagosCheque = BitConverter.ToDouble(buf, 296 + offset);
            TotalPagosClubes = BitConverter.ToDouble(buf, 304 + offset);
            TotalPagoBonos = BitConverter.ToDouble(buf, 312 + offset);
            TotalPagoCertificados = BitConverter.ToDouble(buf, 320 + offset);
            TotalPagosNCredito = BitConverter.ToDouble(buf, 328 + offset);
            TotalPagosOtros2 = BitConverter.ToDouble(buf, 336 + offset);
            TotalPagosOtros3 = BitConverter.ToDouble(buf, 344 + offset);

            // Each count is a 4-byte uint, so the block runs from 352 to 391, just before the
            // percentage totals.
            NumPagosEfectivo = BitConverter.ToUInt32(buf, 352 + offset);
            NumPagosTDebito = BitConverter.ToUInt32(buf, 356 + offset);
            NumPagosTCredito = BitConverter.ToUInt32(buf, 360 + offset);
            NumPagosCheque = BitConverter.ToUInt32(buf, 364 + offset);
            NumPagosClubes = BitConverter.ToUInt32(buf, 368 + offset);
            NumPagosBonos = BitConverter.ToUInt32(buf, 372 + offset);
            NumPagosCertificados = BitConverter.ToUInt32(buf, 376 + offset);
            NumPagosNCredito = BitConverter.ToUInt32(buf, 380 + offset);
            NumPagosOtros2 = BitConverter.ToUInt32(buf, 384 + offset);
            NumPagosOtros3 = BitConverter.ToUInt32(buf, 388 + offset);

            // The last double starts at 416 and ends at byte 423, which gives the record length of
            // 424 bytes.
            Total7PorCiento = BitConverter.ToDouble(buf, 392 + offset);
            Total10PorCiento = BitConverter.ToDouble(buf, 400 + offset);
            Total15PorCiento = BitConverter.ToDouble(buf, 408 + offset);
            TotalXPorCiento = BitConverter.ToDouble(buf, 416 + offset);
        }

    }

    /// <summary>
    /// These are signature-only delegate types, with no shown callers. Several take an IntPtr and
    /// return a bool.
    /// </summary>
    internal delegate void d_AnonymousDelegate();
    internal delegate bool d_readSerNum(IntPtr prt);
    /// <summary>
    /// This delegate returns its date through the out parameter as a uint, the same encoding that
    /// LoadArray reads for dates.
    /// </summary>
    internal delegate bool d_getDateTime(out uint fecha);
    internal delegate bool d_setDateTime(uint fecha, IntPtr ifDate);
    internal delegate bool d_Readcont(IntPtr prt);
    /// <summary>
    /// ComVisible and the fixed Guid expose this delegate type to COM under a stable identity, so
    /// changing the Guid changes that identity.
    /// </summary>
    [ComVisible(true)]
    [Guid("EC6F4284-53B4-4CBB-B4AB-4FC87AA5FADB")]
    internal delegate bool CheckPrt(string port, int baudrate);
}
