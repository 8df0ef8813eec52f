/*
 * Reads Configuracion's values from the test config file and, through AjustesDePrueba, checks its
 * defaults and parsing when a key is changed or removed.
 */
using System;
using Drarara.Base.DefinicionError;
using Xunit;

namespace PuntoDeVenta.Tests.Base
{
    public class ConfiguracionTests
    {
        [Fact]
        public void LeeLosValoresDelArchivoDeConfiguracion()
        {
            Assert.True(Configuracion.Logger);
            Assert.Equal("Pruebas", Configuracion.NombreProducto);
            Assert.Equal(TipoLogError.Disco, Configuracion.EtipoLogError);
            Assert.Equal(TipoLogInfo.Desactivado, Configuracion.EtipoLogInfo);
        }

        [Fact]
        public void SinClaveUsaLosValoresPorDefecto()
        {
            // These keys are absent from the config, so warnings default to disk and the log path
            // to the base directory plus the relative search path.
            Assert.Equal(TipoLogWarning.Disco, Configuracion.EtipoLogWarning);
            Assert.Equal(AppDomain.CurrentDomain.BaseDirectory + AppDomain.CurrentDomain.RelativeSearchPath, Configuracion.UbicacionLogTxt);
            AjustesDePrueba.Con("NombreProducto", null, () => Assert.Equal("DrararaFramework", Configuracion.NombreProducto));
        }

        [Theory]
        [InlineData("true")]
        [InlineData(" 1")]
        [InlineData(null)]
        public void SoloElUnoExactoActivaElLogger(string valor)
        {
            // Only the exact value 1 turns the logger on; true, a leading space or a missing key
            // all leave it off.
            AjustesDePrueba.Con("Logger", valor, () => Assert.False(Configuracion.Logger));
        }

        [Fact]
        public void UnTipoNoNumericoLanzaFormatException()
        {
            // The log type is parsed as a number, so a word throws FormatException.
            AjustesDePrueba.Con("Error", "disco", () => Assert.Throws<FormatException>(() => Configuracion.EtipoLogError));
        }
    }
}
