/*
 * Converts amounts to and from fixed-width digit strings, formats them with dot thousands and
 * comma decimals, and checks that closes given an IGTF base fail on a model without it.
 */
using System;
using Impresora;
using Xunit;

namespace PuntoDeVenta.Tests.Base
{
    /// <summary>The helpers every model inherits from Impresora, through a model that keeps them.</summary>
    public class ImpresoraBaseTests
    {
        private readonly global::Impresora.Impresora imp = new BMCCAMEL();

        /// <summary>
        /// The amount is scaled by 10^decimales, truncated, and zero-padded to entera + decimales
        /// digits. For example, 12.345 with widths 5 and 2 gives 1234 padded to seven digits, and
        /// 7.9 with 3 and 0 gives 007.
        /// </summary>
        [Theory]
        [InlineData("12.345", 5, 2, "0001234")]
        [InlineData("7.9", 3, 0, "007")]
        [InlineData("0.05", 2, 3, "00050")]
        public void DecimalToStringPrintRellenaYTrunca(string monto, int entera, int decimales, string esperado)
        {
            Assert.Equal(esperado, imp.DecimalToStringPrint(decimal.Parse(monto, System.Globalization.CultureInfo.InvariantCulture), entera, decimales));
        }

        [Fact]
        public void StringToDecimalLeeParteEnteraYDecimal()
        {
            Assert.Equal(12.34m, imp.StringToDecimal("0001234", 5, 2));
            Assert.Equal(12.34m, imp.StringToDecimal(imp.DecimalToStringPrint(12.34m, 8, 2), 8, 2));
            // A four-character input against widths 5 and 2 throws ArgumentOutOfRangeException,
            // and a letter among the digits throws FormatException.
            Assert.Throws<ArgumentOutOfRangeException>(() => imp.StringToDecimal("0012", 5, 2));
            Assert.Throws<FormatException>(() => imp.StringToDecimal("00a1234", 5, 2));
        }

        [Fact]
        public void FormatDecimalToCultureInfoUsaPuntoDeMilesYComaDecimal()
        {
            Assert.Equal("1.234,50", imp.FormatDecimalToCultureInfo(1234.5m));
            // The extra decimal of 1234567.891 is dropped, leaving ,89.
            Assert.Equal("1.234.567,89", imp.FormatDecimalToCultureInfo(1234567.891m));
        }

        [Fact]
        public void SinIgtfLosCierresRechazanUnaBaseIgtf()
        {
            Assert.Equal(0, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "0", 10m, new System.Collections.Generic.Dictionary<string, decimal>(), 5m));
            Assert.False(imp.CierreDevolucion(1, "", "", "", "", "1", "1", "", "", "1", "0", 5m));
        }
    }
}
