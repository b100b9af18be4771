/*
 * Checks DocVars.LoadArray on records placed at a non-zero offset. Record zero-fills a buffer and
 * writes one packed date into all three date fields; each test decodes it and reads the reference
 * date. The cases cover a valid date, zero, a buffer one byte short, and an impossible month.
 */
using System;
using Xunit;

namespace FiscalCLRenlalorDLL.Tests
{
    public class DocVarsTests
    {
        /// <summary>
        /// Because this is non-zero, a read that ignored offset would land 37 bytes early and miss
        /// the written dates.
        /// </summary>
        private const int Offset = 37;

        // 2024-03-15 13:45:58 in the packed layout.
        private const uint Packed = (44u << 25) | (3u << 21) | (15u << 16) | (13u << 11) | (45u << 5) | 29u;

        private static byte[] Record(uint fecha, int size)
        {
            var buf = new byte[size];
            foreach (var at in new[] { 128, 148, 160 })
                BitConverter.GetBytes(fecha).CopyTo(buf, Offset + at);
            return buf;
        }

        [Fact]
        public void LoadArrayReadsTheReferenceDateAtItsOffset()
        {
            var buf = Record(0, Offset + 424 + 10);
            BitConverter.GetBytes(Packed).CopyTo(buf, Offset + 128);
            var doc = new DocVars();
            doc.LoadArray(buf, Offset);
            Assert.Equal(new DateTime(2024, 3, 15, 13, 45, 58), doc.OpenDocFechaFacturaReferencia);
        }

        [Fact]
        public void LoadArrayTakesZeroDatesAsNone()
        {
            var doc = new DocVars();
            doc.LoadArray(Record(0, Offset + 424), Offset);
            Assert.Equal(DateTime.MinValue, doc.OpenDocFechaFacturaReferencia);
        }

        [Fact]
        public void LoadArrayThrowsOnAShortBufferOrADateThatIsNone()
        {
            // With Offset + 423 bytes, the last double at 416 lacks its final byte.
            Assert.ThrowsAny<ArgumentException>(() => new DocVars().LoadArray(Record(Packed, Offset + 423), Offset));
            // Month 13 makes no date.
            const uint month13 = (44u << 25) | (13u << 21) | (15u << 16);
            Assert.Throws<ArgumentOutOfRangeException>(() => new DocVars().LoadArray(Record(month13, Offset + 424), Offset));
        }
    }
}
