/*
 * Writes log entries through Mensaje.Guardar into a temporary folder, then checks the text of the
 * resulting file or that no file appeared.
 */
using System;
using System.Diagnostics;
using System.IO;
using Drarara.Base.DefinicionError;
using Drarara.Base.Logger;
using Xunit;

namespace PuntoDeVenta.Tests.Base
{
    public class LoggerTests
    {
        private static string GuardarEnCarpeta(Action guardar)
        {
            // The file is read while the DiarioDePrueba is still open; null means no log file was
            // written.
            using (var prueba = new DiarioDePrueba())
            {
                string archivo = Path.Combine(prueba.Carpeta, "log", "ArchivoLog.txt");
                // The log-path key points at the log subfolder with a trailing separator, and only
                // while the action runs.
                AjustesDePrueba.Con("UbicacionLogTxt", Path.Combine(prueba.Carpeta, "log") + Path.DirectorySeparatorChar, guardar);
                return File.Exists(archivo) ? File.ReadAllText(archivo) : null;
            }
        }

        [Fact]
        public void GuardaElErrorEnElArchivoDeLaCarpetaConfigurada()
        {
            string texto = GuardarEnCarpeta(() => Mensaje.Guardar(new Exception("sin papel"), EventLogEntryType.Error, Capa.Service));
            // The entry holds the exception message followed by a period.
            Assert.Contains("Error\t  : sin papel.", texto);
        }

        [Fact]
        public void UnaExcepcionDrararaLlevaAplicacionYCapa()
        {
            // An exception type implementing IDrararaBaseExcepcion adds the application and layer
            // lines to the entry.
            var error = new DrararaPrueba { Mensaje = "cierre", ECapa = Capa.Data, EAplicacion = Aplicacion.Nomina };
            string texto = GuardarEnCarpeta(() => Mensaje.Guardar(error, EventLogEntryType.Warning));
            Assert.Contains("Error\t  : cierre.", texto);
            Assert.Contains("Aplicacion : Nomina", texto);
            Assert.Contains("Capa       : Data", texto);
        }

        [Fact]
        public void NoGuardaNadaConElLoggerApagadoOElTipoDesactivado()
        {
            Assert.Null(GuardarEnCarpeta(() => AjustesDePrueba.Con("Logger", "0",
                () => Mensaje.Guardar(new Exception("x"), EventLogEntryType.Error, Capa.Service))));
            // Information entries are disabled in the test config, so this overload with a short
            // id writes nothing either.
            Assert.Null(GuardarEnCarpeta(() => Mensaje.Guardar(new Exception("x"), EventLogEntryType.Information, (short)4)));
        }

        private class DrararaPrueba : IDrararaBaseExcepcion
        {
            public Aplicacion EAplicacion { get; set; }
            public Capa ECapa { get; set; }
            public int EventId { get; set; }
            public Interna ExcepcionInterna { get; set; }
            public string IdEtiqueta { get; set; }
            public string Mensaje { get; set; }
            public string PilaLlamada { get; set; }
        }
    }
}
