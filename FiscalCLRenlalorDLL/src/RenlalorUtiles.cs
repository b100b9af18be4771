using System;

namespace FiscalCLRenlalorDLL
{
    /// <summary>
    /// Conversions for the values stored in the printer's document records.
    /// </summary>
    internal static class RenlalorUtiles
    {
        /// <summary>
        /// Unpacks a date-time packed into 32 bits: bits 31-25 year since 1980, 24-21 month,
        /// 20-16 day, 15-11 hour, 10-5 minute, 4-0 seconds divided by 2. 0 means no date and
        /// gives DateTime.MinValue; any other value that makes no date throws, as DateTime's
        /// constructor does.
        /// </summary>
        public static DateTime TacoFechaConvert(uint fecha)
        {
            if (fecha == 0)
                return DateTime.MinValue;
            return new DateTime((int)(fecha >> 25) + 1980, (int)(fecha >> 21) & 0xF, (int)(fecha >> 16) & 0x1F,
                (int)(fecha >> 11) & 0x1F, (int)(fecha >> 5) & 0x3F, (int)(fecha & 0x1F) * 2);
        }
    }
}
