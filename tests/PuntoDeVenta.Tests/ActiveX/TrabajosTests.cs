/*
 * Runs each driver class, picked by name through Conductor.Probar, through whole jobs and compares
 * the exact command lines it sent. Each line carries the driver's tag, such as tm200 or vmax. Each
 * test body gets the driver and a function that returns the lines sent so far, so the assertions
 * come after the calls they check. The rows give, per driver, the expected close result, counter
 * text and sent lines. The same call sequence comes out in different wire formats: comma decimals
 * and two-digit rate codes for one driver, scaled integers and rate letters for the other.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static PuntoDeVenta.Tests.ActiveX.Conductor;

namespace PuntoDeVenta.Tests.ActiveX
{
    /// <summary>The printer jobs of the drivers hosted on FrmImpresoraOCX, as the example runs them.</summary>
    public class TrabajosTests
    {
        private static readonly Dictionary<string, string> SinAux = new Dictionary<string, string>();

        [Theory]
        [InlineData("MivolixPF220ocx", 1, "00000001", "tm200: NPuerto 1", "tm200: ObtenerSerial", "tm200: AbrirCF Ana Perez|V123456789|FACT||||",
            "tm200: Item Cafe|0|2|1,50|16|0", "tm200: Item Pan|0|1|3,25|00|0", "tm200: DescuentoCF 1", "tm200: CerrarCF_Parcial", "tm200: CerrarCF (total 6.73)")]
        [InlineData("EleposImpre", 0, "00000001", "vmax: AbrirCF Ana Perez|V123456789|1||||", "vmax: Item Cafe|2000|150|G|1", "vmax: Item Pan|1000|325|E|1",
            "vmax: SubTotal", "vmax: PagoCF Efectivo|673|1", "vmax: CerrarCF (total 6.73)", "vmax: TextoDNF 1", "vmax: TextoDNF ", "vmax: TextoDNF ", "vmax: CerrarDNF")]
        public void Factura(string clase, int cierre, string ultima, params string[] diario)
        {
            // The expected total of 6.73 is 2 × 1.50 = 3.00 taxed at 16% (3.48), plus 3.25 at rate
            // 0.
            Probar(clase, (imp, enviado) =>
            {
                Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
                // Rate 16 goes out as code 16 or letter G, and rate 0 as 00 or E. Quantity 2 and
                // price 1.50 go as 2 and 1,50 on one driver, and as 2000 and 150 (thousandths and
                // cents) on the other.
                Assert.True(imp.RenglonesFactura("16", 2, 1.50m, "Cafe", "", 0, 0, SinAux));
                Assert.True(imp.RenglonesFactura("0", 1, 3.25m, "Pan", "", 0, 0, SinAux));
                Assert.True(imp.CierreFacturaParcial(0, 0, 0, 0));
                // Payment code 02 covers the whole 6.73, which the vmax driver sends as an
                // Efectivo payment of 673 cents. The return is 1 for one driver and 0 for the
                // other.
                Assert.Equal(cierre, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", 6.73m, new Dictionary<string, decimal> { { "02", 6.73m } }));
                Assert.Equal(diario, enviado());
                Assert.Equal(ultima, imp.UltimaFactura());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx", 1, "tm200: Item Jugo|0|2,5|3,00|16|0", "tm200: Item Galleta|0|2|4,00|08|0", "tm200: Item Jugo|0|1,5|3,00|16|-1",
            "tm200: Item Galleta|0|1|4,00|08|-1", "tm200: CerrarCF (total 7.80)")]
        [InlineData("EleposImpre", 0, "vmax: Item Jugo|2500|300|G|1", "vmax: Item Galleta|2000|400|R|1", "vmax: Item Jugo|1500|300|G|0",
            "vmax: Item Galleta|1000|400|R|0", "vmax: CerrarCF (total 7.80)")]
        public void RenglonesDevueltosDentroDeLaFactura(string clase, int cierre, params string[] diario)
        {
            Probar(clase, (imp, enviado) =>
            {
                // Net lines after the returns: Jugo 2.5 − 1.5 = 1 at 3.00 taxed 16% gives 3.48,
                // and Galleta 2 − 1 = 1 at 4.00 taxed 8% gives 4.32, for a total of 7.80.
                Assert.Equal(cierre, FacturaConDevueltos.Correr(imp, "1"));
                // Only item and close lines are compared. A returned line differs from a sold one
                // only in its last field: -1 instead of 0 on one driver, 0 instead of 1 on the
                // other.
                Assert.Equal(diario, enviado().Where(l => l.Contains(": Item ") || l.Contains(": CerrarCF ")));
                Assert.Equal("00000001", imp.UltimaFactura());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx", "1", "tm200: AbrirCF Ana Perez|V123456789|D|00000001||15122026|1030", "tm200: Item Cafe|0|2|1,50|16|0", "tm200: CerrarCF (total 3.48)")]
        [InlineData("EleposImpre", "00000001", "vmax: AbrirCF Ana Perez|V123456789|D|00000001||15/12/2026|10:30", "vmax: TextoDNF Fact. Orig: 00000001",
            "vmax: TextoDNF ----------------------------------------", "vmax: ItemDev Cafe|2000|150|G|1", "vmax: SubTotal",
            "vmax: TextoDNF ", "vmax: TextoDNF ", "vmax: TextoDNF 00000001", "vmax: CerrarCF (total 3.48)")]
        public void NotaDeCredito(string clase, string ultima, params string[] diario)
        {
            Probar(clase, (imp, enviado) =>
            {
                // The date-time argument is split at its space into date and time. One driver
                // strips the separators and the other keeps them; the latter also prints the
                // original invoice number as text.
                Assert.True(imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "00000001", "15/12/2026 10:30", "", "1"));
                Assert.True(imp.RenglonesDevolucion("16", 2, 1.50m, "Cafe", "", 0, SinAux));
                Assert.True(imp.CierreDevolucionParcial(0, 0, 0, 0));
                Assert.True(imp.CierreDevolucion(1, "", "", "", "", "00000001", "1", "", "", "1", "0"));
                Assert.Equal(diario, enviado());
                // The credit-note counter comes back unpadded from one driver and as eight digits
                // from the other.
                Assert.Equal(ultima, imp.UltimaNC());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx", "tm200")]
        [InlineData("EleposImpre", "vmax")]
        public void ReportesXyZ(string clase, string d)
        {
            Probar(clase, (imp, enviado) =>
            {
                Assert.True(imp.ReporteX());
                Assert.True(imp.ReporteZ());
                Assert.Equal(new[] { d + ": CierreDiario X", d + ": CierreDiario Z" }, enviado());
                // After one Z the counter reads as four digits.
                Assert.Equal("0001", imp.UltimoZ());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx")]
        [InlineData("EleposImpre", "vmax: AbrirDNF", "vmax: TextoDNF hola", "vmax: CerrarDNF")]
        public void DocumentoNoFiscal(string clase, params string[] diario)
        {
            Probar(clase, (imp, enviado) =>
            {
                // One driver sends nothing at all for a non-fiscal document, so its row lists no
                // expected lines.
                Assert.True(imp.AbreDocumentoNOFiscal());
                Assert.True(imp.RenglonDocumentoNOFiscal("hola"));
                Assert.True(imp.CierreDocumentoNOFiscal(""));
                Assert.Equal(diario, enviado());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx", "tm200")]
        [InlineData("EleposImpre", "vmax")]
        public void AnularFactura(string clase, string d)
        {
            Probar(clase, (imp, enviado) =>
            {
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                Assert.True(imp.AnularFactura());
                // Only the last line sent is checked, so whatever the header sent before the
                // cancel is ignored.
                Assert.Equal(d + ": CancelaCF", enviado()[enviado().Length - 1]);
            });
        }

        /// <summary>Drawer, reprints and buffer clearing report success and send the printer nothing.</summary>
        [Theory]
        [InlineData("MivolixPF220ocx")]
        [InlineData("EleposImpre")]
        public void GavetaReimpresionYBufferNoEnvianNada(string clase)
        {
            Probar(clase, (imp, enviado) =>
            {
                Assert.True(imp.AbrirGaveta());
                Assert.True(imp.ReimprimirFactura("12"));
                Assert.True(imp.ReimprimirNotaDeCredito("12"));
                Assert.True(imp.LimpiaBuffer());
                Assert.Empty(enviado());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx", "tm200", "PF22200001", "7", "tm200: ObtenerSerial", "tm200: ObtenerSerial", "tm200: Status N", "tm200: Status N", "tm200: Status N")]
        [InlineData("EleposImpre", "vmax", "VMX1000001", "00000007", "vmax: LeeDatosFiscales", "vmax: Serial", "vmax: UltimoCFAbierto", "vmax: UltimaNCAbierta", "vmax: LeeZ")]
        public void Consultas(string clase, string d, string serial, string nc, params string[] diario)
        {
            Probar(clase, (imp, enviado) =>
            {
                // The device stub keeps counters under the driver tag plus a suffix. The queries
                // read them back: invoice 41 as eight digits, Z 3 as four, and credit note 7
                // padded only by the vmax driver.
                Stubs.Dispositivo.Guardar(d + ".factura", 41);
                Stubs.Dispositivo.Guardar(d + ".notacredito", 7);
                Stubs.Dispositivo.Guardar(d + ".z", 3);
                Assert.True(imp.ProbarConexion());
                Assert.Equal(serial, imp.SerialImpre());
                Assert.Equal("00000041", imp.UltimaFactura());
                Assert.Equal(nc, imp.UltimaNC());
                Assert.Equal("0003", imp.UltimoZ());
                Assert.Equal(diario, enviado());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx", "tm200: ExtraItem linea|0", "tm200: ExtraItem Gracias|0")]
        [InlineData("EleposImpre", "vmax: TextoDNF Gracias", "vmax: TextoDNF Juan")]
        public void ComentariosDeRenglonYFinal(string clase, params string[] diario)
        {
            Probar(clase, (imp, enviado) =>
            {
                // One driver sends the line comment as ExtraItem and only the first final comment.
                // The other sends nothing for the line comment and each non-empty final comment as
                // TextoDNF.
                Assert.True(imp.RenglonesComentario("linea"));
                imp.imprimeComentarioFinal("Gracias", "Juan", "", "", "", "", "", "");
                Assert.Equal(diario, enviado());
            });
        }

        [Theory]
        [InlineData("MivolixPF220ocx")]
        [InlineData("EleposImpre")]
        [InlineData("MivolixT88TMFI")]
        public void ErroresYModoNoSoportados(string clase)
        {
            Probar(clase, (imp, enviado) =>
            {
                Assert.Throws<NotImplementedException>(() => imp.MensajeError());
                Assert.Throws<NotImplementedException>(() => imp.ErrorEstatus());
                Assert.Throws<NotImplementedException>(() => imp.ModoImpre());
            });
        }

        /// <summary>The TorvaLix control reaches the field the driver reads, and under Mono no
        /// ActiveX object is behind it.</summary>
        [Fact]
        public void MivolixT88TMFIInformaQueSuControlNoEstaDisponible()
        {
            Probar("MivolixT88TMFI", (imp, enviado) =>
            {
                Assert.Throws<AxHost.InvalidActiveXStateException>(() => imp.ReporteX());
                // EncabezadoFactura wraps the control's exception in a plain Exception whose
                // message carries the inner type name, while ReporteX lets the exception escape
                // unchanged.
                Exception ex = Assert.Throws<Exception>(() => imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
                Assert.Contains("InvalidActiveXStateException", ex.Message);
            });
        }
    }
}
