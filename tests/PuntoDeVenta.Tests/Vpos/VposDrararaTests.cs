/*
 * Tests VposDrarara's sale, void, summary, close, copy and last-transaction calls by checking the
 * journal line each one writes and the response it returns. Venta and Consulta turn a test
 * parameter into the method to call, so one theory can cover every variant. Each test reads the
 * lines collected by a DiarioDePrueba. The last test repeats the calls in a separate AppDomain and
 * gets the results back through domain data.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using Xunit;

namespace PuntoDeVenta.Tests.Vpos
{
    public class VposDrararaTests
    {
        /// <summary>
        /// Any kind other than the first three, such as "amex", falls through to the Amex credit
        /// sale.
        /// </summary>
        private static Func<decimal, string, string> Venta(VposDrarara.VposDrarara vpos, string tipo)
        {
            switch (tipo)
            {
                case "venta": return vpos.procesoVenta;
                case "debito": return vpos.procesoVentaDebito;
                case "credito": return vpos.procesoVentaCredito;
                default: return vpos.procesoVentaCreditoAmex;
            }
        }

        private static Func<string> Consulta(VposDrarara.VposDrarara vpos, string nombre)
        {
            // CreateDelegate throws if vpos has no parameterless method returning string with this
            // name, so a misspelled name fails the test.
            return (Func<string>)Delegate.CreateDelegate(typeof(Func<string>), vpos, nombre);
        }

        // Every sale kind sends the amount in whole cents, whatever decimals the value carries.
        [Theory]
        [InlineData("venta", "12.345", "venta", "1234")]
        [InlineData("debito", "12.5", "ventad", "1250")]
        [InlineData("credito", "7.5", "ventac", "750")]
        [InlineData("amex", "100", "ventaa", "10000")]
        public void CadaVentaEnviaSuMontoYRenombraElComprobanteConLaFactura(string tipo, string monto, string funcion, string enviado)
        {
            using (var d = new DiarioDePrueba())
            {
                // The invariant culture reads the dot as the decimal separator on any locale. For
                // example, 12.345 is sent as 1234, so the part below a cent is dropped, not
                // rounded.
                string respuesta = Venta(new VposDrarara.VposDrarara(), tipo)(decimal.Parse(monto, CultureInfo.InvariantCulture), "F0001");

                Assert.Equal("dllcredicard: " + funcion + " P,P,P,P," + enviado + ",P", d.Lineas.Single());
                string[] campos = respuesta.Split(',');
                Assert.Equal("00", campos[0]);
                // The third field is the receipt path: the terminal's voucher000001.txt renamed to
                // carry the invoice "F0001", with the old name gone.
                Assert.StartsWith("voucher000001_F0001_", campos[2]);
                Assert.EndsWith(".txt", campos[2]);
                Assert.True(File.Exists(campos[2]));
                Assert.False(File.Exists("voucher000001.txt"));
            }
        }

        // When the terminal's receipt file is not on disk, the sale's response comes back whole.
        [Fact]
        public void SinComprobanteEnDiscoLaRespuestaQuedaEntera()
        {
            using (var d = new DiarioDePrueba())
            {
                // A folder in its place keeps the terminal from writing the receipt file.
                Directory.CreateDirectory("voucher000001.txt");
                // When the rename cannot happen, the third field keeps the terminal's own file
                // name and the amount appears as 12.34.
                Assert.Equal("00,APROBADA,voucher000001.txt,000001,12.34,venta", new VposDrarara.VposDrarara().procesoVenta(12.34m, "F0001"));
            }
        }

        [Theory]
        [InlineData("anulacion", "anulacion P,P,P")]
        [InlineData("resumenCredito", "emiterescr")]
        [InlineData("resumenDebito", "emiteresdb")]
        [InlineData("resumenCreditoAmex", "emiteresam")]
        [InlineData("cierre", "cierre")]
        [InlineData("cierreCredito", "cierrec")]
        [InlineData("cierreDebito", "cierred")]
        [InlineData("cierreAmex", "cierrea")]
        [InlineData("emiteCopia", "emitecopia")]
        [InlineData("ultimaTransaccion", "ultima")]
        public void AnulacionResumenesCierresCopiaYUltimaLlamanASuFuncion(string metodo, string enviado)
        {
            using (var d = new DiarioDePrueba())
            {
                // Each call must write exactly one journal line naming its terminal function. Only
                // anulacion adds arguments.
                string respuesta = Consulta(new VposDrarara.VposDrarara(), metodo)();

                Assert.StartsWith("00,", respuesta);
                Assert.Equal("dllcredicard: " + enviado, d.Lineas.Single());
            }
        }

        /// <summary>
        /// These are the same ten methods as the theory above, run in this order inside the other
        /// domain.
        /// </summary>
        private static readonly string[] Consultas = { "anulacion", "resumenCredito", "resumenDebito", "resumenCreditoAmex", "cierre",
            "cierreCredito", "cierreDebito", "cierreAmex", "emiteCopia", "ultimaTransaccion" };

        // Runs in a domain whose dllcredicard.dll has no dllmap beside it, so the terminal library
        // is not found.
        private static void SinBiblioteca()
        {
            var vpos = new VposDrarara.VposDrarara();
            // The callback runs in the other domain, so results go into that domain's data. The
            // queries run before the sale, so their results are stored even though the sale
            // throws.
            AppDomain.CurrentDomain.SetData("consultas", Consultas.Select(m => Consulta(vpos, m)()).ToArray());
            try
            {
                vpos.procesoVentaDebito(1m, "F1");
            }
            catch (Exception ex)
            {
                // Only the message string is stored, so no exception object has to cross back.
                AppDomain.CurrentDomain.SetData("venta", ex.Message);
            }
        }

        [Fact]
        public void SinLaBibliotecaLasVentasLanzanYLoDemasDevuelveElError()
        {
            using (var d = new DiarioDePrueba())
            {
                // Only .dll files are copied into d.Carpeta, so the new domain loads the code
                // under test without the base directory's other files.
                foreach (string dll in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
                    File.Copy(dll, Path.Combine(d.Carpeta, Path.GetFileName(dll)));
                AppDomain dominio = AppDomain.CreateDomain("sin-biblioteca", null, new AppDomainSetup { ApplicationBase = d.Carpeta });
                try
                {
                    dominio.DoCallBack(SinBiblioteca);
                    string venta = (string)dominio.GetData("venta");
                    string[] consultas = (string[])dominio.GetData("consultas");

                    // A sale reports failure by throwing with a prefix that names the method. The
                    // rest of the message must mention dllcredicard and match exactly what every
                    // query returned instead of throwing.
                    Assert.StartsWith("Error en: VposDrarara.procesoVentaDebito. ", venta);
                    string error = venta.Substring("Error en: VposDrarara.procesoVentaDebito. ".Length);
                    Assert.Contains("dllcredicard", error);
                    Assert.All(consultas, c => Assert.Equal(error, c));
                    // An empty journal shows that no call reached the terminal.
                    Assert.Empty(d.Lineas);
                }
                finally
                {
                    // Unloading in finally frees the domain even when an assertion fails.
                    AppDomain.Unload(dominio);
                }
            }
        }
    }
}
