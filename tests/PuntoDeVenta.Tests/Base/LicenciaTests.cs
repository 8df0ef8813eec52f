/*
 * Checks the license code parser: malformed codes, the license type read from the second
 * dash-separated field, and the month and year of a temporary license.
 */
using Drarara.Base.Logger;
using Xunit;

namespace PuntoDeVenta.Tests.Base
{
    public class LicenciaTests
    {
        [Theory]
        [InlineData("")]
        [InlineData("9998-1234")]
        [InlineData("1234-1234-3-PV23-3")]
        [InlineData("XYZXYZ1-1234-3-PV23-3")]
        [InlineData("9998-X999-3-PV23-3")]
        [InlineData("9998-1234-3-XX99-3")]
        public void RechazaCodigosMalFormados(string codigo)
        {
            string mensaje;
            Assert.True(ValidarLicencias.ValidarLicencia(codigo, out mensaje, ValidarLicencias.pTipoSitema.PVTA));
            // Every malformed code, from empty to wrongly shaped fields, gives the same message.
            Assert.Equal("Licencia inválida.", mensaje);
        }

        /// <summary>
        /// The first character of the second field selects the type: I, T or C, with anything else
        /// meaning standard.
        /// </summary>
        [Theory]
        [InlineData("X-I123", ValidarLicencias.pTipoLicencia.Interna)]
        [InlineData("X-T312", ValidarLicencias.pTipoLicencia.Temporal)]
        [InlineData("X-C123", ValidarLicencias.pTipoLicencia.Cortesia)]
        [InlineData("X-1234", ValidarLicencias.pTipoLicencia.Estándar)]
        public void LeeElTipoDelSegundoCampo(string codigo, ValidarLicencias.pTipoLicencia tipo)
        {
            Assert.Equal(tipo, ValidarLicencias.getTipoLicencia(codigo));
        }

        /// <summary>
        /// After T, B reads as month 11 and the next two characters as the year; a non-temporary
        /// code gives 0 and 0.
        /// </summary>
        [Theory]
        [InlineData("X-T312", 3, 12)]
        [InlineData("X-TB25", 11, 25)]
        [InlineData("X-1234", 0, 0)]
        public void LeeMesYAnhoDeUnaTemporal(string codigo, int mes, int anho)
        {
            int m, a;
            ValidarLicencias.getFechaTemporal(codigo, out m, out a);
            Assert.Equal(mes, m);
            Assert.Equal(anho, a);
        }
    }
}
