/*
 * Tests of the FrmImpresoraOCX drivers, checked by the journal lines they write. Most tests go
 * through Conductor.Probar, so they see only the lines written after the driver's constructor, in
 * es-VE culture. The FrmImpresoraOCX test and the cross-thread test open DiarioDePrueba themselves
 * and count lines from the folder's start. The cross-thread test runs the driver's form on an STA
 * thread with a message loop, blocks that loop, then calls from a third thread.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using Impresora;
using Xunit;
using static PuntoDeVenta.Tests.ActiveX.Conductor;
using Imp = Impresora.Impresora;

namespace PuntoDeVenta.Tests.ActiveX
{
    /// <summary>The rules the jobs of the FrmImpresoraOCX drivers rest on.</summary>
    public class ReglasTests
    {
        /// <summary>
        /// Passed where a line carries no extra commands; the tests add no entries to it.
        /// </summary>
        private static readonly Dictionary<string, string> SinAux = new Dictionary<string, string>();

        [Fact]
        public void MivolixPF220ocxFormateaTasasDescuentosYCantidades()
        {
            var imp = new MivolixPF220ocx();
            // A rate becomes two digits; a rate that isn't a number becomes "00".
            Assert.Equal("08", imp.devolverTasa("8"));
            Assert.Equal("16", imp.devolverTasa("16"));
            Assert.Equal("00", imp.devolverTasa("x"));
            Assert.Equal("87500000", imp.devolverDescuentoString(12.5m));
            // The leading zero is dropped. 1.005 expected as "1.01" pins rounding away from zero,
            // since rounding half to even would give "1.00".
            Assert.Equal(".50", MivolixPF220ocx.devolverCatidadEnString(0.5m, 2));
            Assert.Equal("1.01", MivolixPF220ocx.devolverCatidadEnString(1.005m, 2));
        }

        [Fact]
        public void MivolixPF220ocxCortaLaDescripcionYDescuentaLaFraccion()
        {
            Probar("MivolixPF220ocx", (imp, enviado) =>
            {
                // The description goes out cut to its first 20 characters, and 1.5 goes out as
                // "1,5" in es-VE culture.
                imp.RenglonesFactura("16", 1.5m, 10m, "Cafe con leche y azucar", "", 0, 0, SinAux);
                // A returned line carries "-1" in its last field and its rate padded to "08".
                imp.DevuelveRenglon("8", 1, 10m, "Pan", "", 0);
                imp.CierreFacturaParcial(10, 0, 0, 0);
                Assert.Equal(new[] { "tm200: Item Cafe con leche y azu|0|1,5|10|16|0", "tm200: Item Pan|0|1|10|08|-1",
                    "tm200: DescuentoCF 0,9", "tm200: CerrarCF_Parcial" }, enviado());
            });
        }

        [Fact]
        public void EleposImpreLlevaTasasCantidadesYPreciosComoLaImpresora()
        {
            Probar("EleposImpre", (imp, enviado) =>
            {
                // The quantity goes out in thousandths (1.234 gives 1234) and the price in cents,
                // its third decimal dropped (12.345 gives 1234). Rates map to letters: 12 and 16
                // give G, 8 gives R, 22 gives A, and any other gives E.
                imp.RenglonesFactura("12", 1.234m, 12.345m, "A", "", 0, 0, SinAux);
                imp.RenglonesFactura("8", 1, 1, "B", "", 0, 0, SinAux);
                imp.RenglonesFactura("22", 1, 1, "C", "", 0, 0, SinAux);
                // A TASA command overrides the percentage: "\"" prints at R, and "x" falls to E.
                imp.RenglonesFactura("16", 1, 1, "D", "", 0, 0, new Dictionary<string, string> { { "TASA", "\"" } });
                imp.RenglonesFactura("16", 1, 1, "E", "", 0, 0, new Dictionary<string, string> { { "TASA", "x" } });
                Assert.Equal(new[] { "vmax: Item A|1234|1234|G|1", "vmax: Item B|1000|100|R|1", "vmax: Item C|1000|100|A|1",
                    "vmax: Item D|1000|100|R|1", "vmax: Item E|1000|100|E|1" }, enviado());
            });
        }

        /// <summary>A line discount goes out as its own item and leaves its rate's total; a global
        /// discount is split over the rates' totals; the cash paid adds the change.</summary>
        [Fact]
        public void EleposImpreDescuentosPorTasaYPagoConVuelto()
        {
            Probar("EleposImpre", (imp, enviado) =>
            {
                imp.EncabezadoFactura("Ana", "V1", "", "", "1");
                // The line discount goes out as an ItemDesc of 10.00, as "1000", right after its
                // item.
                imp.RenglonesFactura("16", 1, 100, "Cafe", "", 10, 10, SinAux);
                imp.RenglonesFactura("0", 1, 50, "Pan", "", 0, 0, SinAux);
                // The global 10% is split by rate into the fields E, G, R: Pan 50 gives 500 on E,
                // and Cafe 100 less 10 gives 900 on G.
                imp.CierreFacturaParcial(10, 0, 0, 0);
                // The cash line is the amount paid plus the change: 1 + 6.73 gives "773".
                imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "1", 6.73m, new Dictionary<string, decimal>());
                // The first two lines, the header and the Cafe item, are skipped.
                Assert.Equal(new[] { "vmax: ItemDesc Descuento 10%|1000|G|0", "vmax: Item Pan|1000|5000|E|1",
                    "vmax: DescuentoCF Descuento Global|500|900|000|000", "vmax: SubTotal", "vmax: PagoCF Efectivo|773|1" },
                    new ArraySegment<string>(enviado(), 2, 5));
            });
        }

        /// <summary>A line whose TASA command names another rate than its percentage goes into the
        /// global discount at the rate it was printed with.</summary>
        [Fact]
        public void EleposImpreDescuentoGlobalSobreLaTasaDelComando()
        {
            Probar("EleposImpre", (imp, enviado) =>
            {
                imp.RenglonesFactura("16", 1, 100, "Cafe", "", 0, 0, new Dictionary<string, string> { { "TASA", "\"" } });
                imp.CierreFacturaParcial(10, 0, 0, 0);
                // The 10% of 100 lands in the third field, the R one the TASA command chose, not
                // in G.
                Assert.Equal(new[] { "vmax: Item Cafe|1000|10000|R|1", "vmax: DescuentoCF Descuento Global|000|000|1000|000" },
                    new ArraySegment<string>(enviado(), 0, 2));
            });
        }

        /// <summary>A line discount goes out as its amount: the caller's on a sale line, the
        /// percentage of the line on a returned one.</summary>
        [Fact]
        public void EleposImpreDescuentoDeRenglonLlevaSuMonto()
        {
            Probar("EleposImpre", (imp, enviado) =>
            {
                // The sale line sends the caller's amount of 3 as 300. The returned line sends 15%
                // of 2 × 10, which is also 300.
                imp.RenglonesFactura("16", 1, 20, "Cafe", "", 15, 3, SinAux);
                imp.RenglonesDevolucion("16", 2, 10, "Pan", "", 15, SinAux);
                // Each discount is the line after its item, so indexes 1 and 3 hold them.
                Assert.Equal(new[] { "vmax: ItemDesc Descuento 15%|300|G|0", "vmax: ItemDesc Descuento 15%|300|G|0" },
                    new[] { enviado()[1], enviado()[3] });
            });
        }

        [Fact]
        public void EleposImpreCierraLaNotaDeCreditoConDireccionYTelefono()
        {
            Probar("EleposImpre", (imp, enviado) =>
            {
                // The address text comes before the phone, then the "F9" text, and CerrarCF comes
                // last.
                imp.CierreDevolucion(1, "555", "Av 1", "", "", "F9", "1", "", "", "1", "0");
                Assert.Equal(new[] { "vmax: TextoDNF Direcci\u00A2n : Av 1", "vmax: TextoDNF Telefono: 555", "vmax: TextoDNF F9", "vmax: CerrarCF" }, enviado());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx", "<custom><I503><linea>Luis</linea><linea>J1</linea><linea>F9</linea><linea>555</linea><linea>extra</linea></I503></custom>",
            "tm200: AbrirCF Luis|J1|FACT|F9|555|F9|extra")]
        [InlineData("EleposImpre", "<custom><I700><linea>Luis</linea><linea>J1</linea><linea>F9</linea></I700></custom>", "vmax: AbrirCF Luis|J1|1||||")]
        public void EncabezadoPersonalizado(string clase, string direccion, string abrir)
        {
            Probar(clase, (imp, enviado) =>
            {
                // The custom lines replace the caller's name and RIF. Only the last journal line,
                // the opening, is checked.
                imp.EncabezadoFactura("Ana", "V1", direccion, "0212", "1");
                Assert.Equal(abrir, enviado()[enviado().Length - 1]);
            });
        }

        [Fact]
        public void FrmImpresoraOCXCortaNombreA38YRifA12()
        {
            // This test doesn't use Probar, so the journal holds every line from the form's
            // creation, the serial query included, and the culture is left as it stands.
            using (var d = new DiarioDePrueba())
            {
                var forma = new FrmImpresoraOCX();
                // A 45-character name goes out as 38 characters, and the RIF as its first 12
                // characters, "J-1234567890".
                Assert.True(forma.EncabezadoFactura(new string('N', 45), "J-123456789012345", "Av 1", "0212", "F7"));
                Assert.True(forma.resp);
                Assert.Equal(new[] { "tm200: ObtenerSerial", "tm200: AbrirCF " + new string('N', 38) + "|J-1234567890|FACT|F7|0212||" }, d.Lineas);
            }
        }

        /// <summary>
        /// Called off the form's thread, the drivers hand the device's part to the thread that made
        /// the form: while that thread is busy, the call waits and the printer is sent nothing.
        /// </summary>
        [Theory]
        [InlineData("MivolixPF220ocx", "tm200: Item Cafe|0|2|1,50|16|0")]
        [InlineData("EleposImpre", "vmax: Item Cafe|2000|150|G|1")]
        public void LlamadasDesdeOtroHiloPasanAlHiloDeLaForma(string clase, string linea)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = null;
                Form forma = null, marco = null;
                var lista = new ManualResetEventSlim();
                // The driver and its form are made on this thread, so a call from any other thread
                // needs an Invoke to reach them.
                var hilo = new Thread(() =>
                {
                    imp = Nueva(clase);
                    forma = (Form)imp.GetType().GetField("Formaocx").GetValue(imp);
                    // Reading Handle creates the window, which InvokeRequired needs before it can
                    // answer true.
                    forma.Handle.ToString();
                    // The loop runs on a form of its own: Mono's ExitThread does not end a bare one.
                    marco = new Form();
                    // Load fires only once the loop is running, so lista.Wait returns with the
                    // forms and the loop ready.
                    marco.Load += (s, e) => lista.Set();
                    Application.Run(marco);
                });
                hilo.SetApartmentState(ApartmentState.STA);
                hilo.Start();
                lista.Wait();
                var puerta = new ManualResetEventSlim();
                try
                {
                    Assert.True(forma.InvokeRequired);
                    // Queued on the loop, this blocks the form's thread until puerta is set, so
                    // the marshaled call cannot run yet.
                    marco.BeginInvoke(new Action(puerta.Wait));
                    int antes = d.Lineas.Length;
                    bool resultado = false;
                    var llamador = new Thread(() =>
                    {
                        // The calling thread doesn't take on the test's culture; without this
                        // line, 1.50 wouldn't go out as "1,50".
                        Thread.CurrentThread.CurrentCulture = Cultura;
                        resultado = imp.RenglonesFactura("16", 2, 1.50m, "Cafe", "", 0, 0, SinAux);
                    });
                    llamador.Start();
                    // After 300 ms the call is still waiting, and the next line checks that
                    // nothing reached the journal.
                    Assert.False(llamador.Join(300));
                    Assert.Equal(antes, d.Lineas.Length);
                    puerta.Set();
                    // Once the gate opens, the call must finish and write exactly the expected
                    // line at index antes.
                    Assert.True(llamador.Join(5000));
                    Assert.True(resultado);
                    Assert.Equal(linea, d.Lineas[antes]);
                }
                finally
                {
                    // Set again so that a failed assertion can't leave the loop blocked. Closing
                    // marco ends Application.Run, and then the thread can be joined.
                    puerta.Set();
                    marco.Invoke(new Action(marco.Close));
                    hilo.Join();
                }
            }
        }
    }
}
