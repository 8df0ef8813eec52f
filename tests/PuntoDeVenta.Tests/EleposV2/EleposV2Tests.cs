/*
 * Runs the three Elepos V2 models through invoices, credit notes, reports, non-fiscal text,
 * discounts, rate codes and queries, and checks the commands journaled by vmax3fpi. Nueva builds
 * the model by type with any constructor arguments and loads its configuration. Enviado reduces
 * the journal to bare commands. EnOrden checks that expected commands occur in order, allowing
 * other lines between them.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Impresora;
using Xunit;
using Modelo = Impresora.Impresora;

namespace PuntoDeVenta.Tests.EleposV2
{
    /// <summary>
    /// The printer jobs of EleposImpreV2, EleposImpreV2_2204 and EleposImpreV2_2303, called as the
    /// example calls them, over VmaxComClass and the vmax3fpi stand-in.
    /// </summary>
    public class EleposV2Tests
    {
        public static IEnumerable<object[]> Modelos = new[] { new object[] { typeof(EleposImpreV2) }, new object[] { typeof(EleposImpreV2_2204) }, new object[] { typeof(EleposImpreV2_2303) } };
        private static readonly Dictionary<string, string> SinAux = new Dictionary<string, string>();

        /// <summary>The model as the example builds it, with the port closed before, so that it opens it itself.</summary>
        private static Modelo Nueva(Type tipo, params object[] puerto)
        {
            new global::VmaxComVe.VmaxComClass().CerrarPuerto();
            // With no arguments the parameterless constructor is used; the closed-port test passes
            // COM0.
            var imp = (Modelo)Activator.CreateInstance(tipo, puerto);
            imp.cargarConfiguracionImpresora();
            return imp;
        }

        private static string[] Enviado(DiarioDePrueba d)
        {
            // Drops the 10-character vmax3fpi: prefix and the serial-port lines, leaving only
            // commands.
            return d.Lineas.Select(l => l.Substring("vmax3fpi: ".Length)).Where(l => !l.EndsWith("SerialPort") && !l.Contains("SerialPort COM")).ToArray();
        }

        /// <summary>The lines expected appear in the journal in this order.</summary>
        private static void EnOrden(DiarioDePrueba d, params string[] esperado)
        {
            // Walks the journal once, advancing on each exact match of the next expected line, so
            // lines in between are ignored but order counts. Expecting a then c passes for a, b, c
            // and fails for c, a. The message names the first expected line not found.
            int i = 0;
            foreach (string linea in Enviado(d))
                if (i < esperado.Length && linea == esperado[i])
                    i++;
            Assert.True(i == esperado.Length, "falta \"" + (i < esperado.Length ? esperado[i] : "") + "\" en:\n" + string.Join("\n", Enviado(d)));
        }

        /// <summary>
        /// Opens invoice 1 and sells 2 × 1.50 at 16% and 1 × 3.25 at 0%, leaving each test to close
        /// it.
        /// </summary>
        private static void Factura(Modelo imp)
        {
            Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
            Assert.True(imp.RenglonesFactura("16", 2, 1.50m, "Cafe", "", 0, 0, SinAux));
            Assert.True(imp.RenglonesFactura("0", 1, 3.25m, "Pan", "", 0, 0, SinAux));
        }

        [Theory, MemberData(nameof(Modelos))]
        public void FacturaPagadaEnEfectivo(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Factura(imp);
                Assert.True(imp.CierreFacturaParcial(0, 0, 0, 0));
                Assert.Equal(1, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", 6.73m, new Dictionary<string, decimal> { { "02", 6.73m } }));
                Assert.Equal(1, int.Parse(imp.UltimaFactura()));
                // Each N line carries the quantity with three decimals and the price, padded to 20
                // characters, then the amount in cents and the rate code. For example 2 × 1.50 =
                // 3.00 becomes 0000000300 at code 1 for 16%, and Pan goes at code 0. The 6.73
                // payment is 000000000673.
                EnOrden(d, "L|&|1", "V|Razon Social: Ana Perez", "V|CI/Rif: V123456789", "V|Cafe", "N|1|2,000xBs1,50        |0000000300|1",
                    "V|Pan", "N|1|1,000xBs3,25        |0000000325|0", "P|1|Efectivo            |000000000673", "V|1", "M", "Y3");
                Assert.DoesNotContain(Enviado(d), l => l.EndsWith("(NAK)"));
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void RenglonesDevueltosDentroDeLaFactura(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.Equal(1, FacturaConDevueltos.Correr(imp, "1"));
                Assert.Equal(1, int.Parse(imp.UltimaFactura()));
                // Flag 1 sells and flag 0 returns. 2.5 × 3.00 sold less 1.5 × 3.00 returned leaves
                // 3.00 at code 1, and 2 × 4.00 less 1 × 4.00 leaves 4.00 at code 2. In integer
                // cents, 348 + 432 = 780.
                EnOrden(d, "N|1|2,500xBs3,00        |0000000750|1", "N|1|2,000xBs4,00        |0000000800|2", "N|0|1,500xBs3,00        |0000000450|1",
                    "N|0|1,000xBs4,00        |0000000400|2", "P|1|Efectivo            |000000000780", "M");
                // The invoice's bases at 16% and 8%, 3.00 and 4.00, make 7.80 with their tax.
                Assert.Equal(780, Stubs.Dispositivo.Leer("vmax3fpi.venta1", 0) * 116 / 100 + Stubs.Dispositivo.Leer("vmax3fpi.venta2", 0) * 108 / 100);
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void NotaDeCreditoSobreUnaFactura(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "7", "01/12/2026 10:30", "VMX1000001", "1"));
                Assert.True(imp.RenglonesDevolucion("16", 1, 1.50m, "Cafe", "", 0, SinAux));
                Assert.True(imp.CierreDevolucionParcial(0, 0, 0, 0));
                Assert.True(imp.CierreDevolucion(1, "", "", "", "", "7", "1", "", "", "1", "0"));
                Assert.Equal(1, int.Parse(imp.UltimaNC()));
                // The credit note opens with L|&|2 where the invoice uses L|&|1. It prints the
                // affected invoice, its date without the time and the serial, and sends its line
                // as R instead of N.
                EnOrden(d, "L|&|2", "V|Razon Social: Ana Perez", "V|CI/Rif: V123456789", "V|Numero: 7", "V|Fecha: 01/12/2026",
                    "V|Serial Fiscal: VMX1000001", "V|Fact. Orig: 7", "V|Cafe", "R|1|1,000xBs1,50        |0000000150|1", "V|7", "M");
                Assert.DoesNotContain(Enviado(d), l => l.EndsWith("(NAK)"));
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void ReportesXYZ(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.ReporteX());
                Assert.True(imp.ReporteZ());
                Assert.Equal(1, int.Parse(imp.UltimoZ()));
                // The whole journal is exactly X, Z and then Y1, and the Z counter reads 1
                // afterwards.
                Assert.Equal(new[] { "X", "Z", "Y1" }, Enviado(d));
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void DocumentoNoFiscalYAnulacion(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.AbreDocumentoNOFiscal());
                Assert.True(imp.RenglonDocumentoNOFiscal("Hola"));
                Assert.True(imp.CierreDocumentoNOFiscal(""));
                Assert.True(imp.EncabezadoFactura("Luis", "V1", "", "", "1"));
                Assert.True(imp.AnularFactura());
                // Non-fiscal text is framed by S and T with each line as V. The invoice then
                // opened with L|&|1 is cancelled with Q, which must be the last command.
                Assert.Equal(new[] { "S", "V|Hola", "T", "L|&|1" }, Enviado(d).Take(4));
                Assert.Equal("Q", Enviado(d).Last());
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void GavetaReimpresionBufferYComentarioDeRenglonNoEnvianNada(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.AbrirGaveta());
                Assert.True(imp.ReimprimirFactura("5"));
                Assert.True(imp.ReimprimirNotaDeCredito("5"));
                Assert.True(imp.LimpiaBuffer());
                Assert.True(imp.RenglonesComentario("Nota"));
                // All five calls report success and send no command.
                Assert.Empty(Enviado(d));
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void MensajeErrorEstatusYModoNoSoportados(Type tipo)
        {
            // Runs outside DiarioDePrueba; all three calls must throw NotImplementedException.
            var imp = Nueva(tipo);
            Assert.Throws<NotImplementedException>(() => imp.MensajeError());
            Assert.Throws<NotImplementedException>(() => imp.ErrorEstatus());
            Assert.Throws<NotImplementedException>(() => imp.ModoImpre());
        }

        /// <summary>
        /// EleposImpreV2 returns counters unpadded, as 0. The 2204 and 2303 models pad document
        /// numbers to nine digits and the Z number to eight. The expected journal lists Y0 twice,
        /// Y3 twice, then Y1.
        /// </summary>
        [Theory]
        [InlineData(typeof(EleposImpreV2), "0", "0")]
        [InlineData(typeof(EleposImpreV2_2204), "000000000", "00000000")]
        [InlineData(typeof(EleposImpreV2_2303), "000000000", "00000000")]
        public void ConsultasDeSerialYContadores(Type tipo, string documento, string z)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.ProbarConexion());
                Assert.Equal("VMX1000001", imp.SerialImpre());
                Assert.Equal(documento, imp.UltimaFactura());
                Assert.Equal(documento, imp.UltimaNC());
                Assert.Equal(z, imp.UltimoZ());
                Assert.Equal(new[] { "Y0", "Y0", "Y3", "Y3", "Y1" }, Enviado(d));
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void ConElPuertoCerradoNoHayConexionNiSerial(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                // With COM0, the connection test fails and the serial comes back as ten question
                // marks. The header is refused and nothing is sent.
                var imp = Nueva(tipo, "COM0");
                Assert.False(imp.ProbarConexion());
                Assert.Equal("??????????", imp.SerialImpre());
                Assert.False(imp.EncabezadoFactura("Ana", "V1", "", "", "1"));
                Assert.Empty(Enviado(d));
            }
        }

        /// <summary>
        /// The 40-character closing comment is printed whole by EleposImpreV2 and 2204, while 2303
        /// sends its first 39 characters. A comment in &lt;custom&gt;&lt;P700&gt;&lt;linea&gt; form
        /// prints one V line per linea and nothing more. A plain comment prints three lines, itself
        /// and the seller text first.
        /// </summary>
        [Theory]
        [InlineData(typeof(EleposImpreV2), "Gracias por su compra, vuelva pronto!!!!", "V|Gracias por su compra, vuelva pronto!!!!")]
        [InlineData(typeof(EleposImpreV2_2204), "Gracias por su compra, vuelva pronto!!!!", "V|Gracias por su compra, vuelva pronto!!!!")]
        [InlineData(typeof(EleposImpreV2_2303), "Gracias por su compra, vuelva pronto!!!!", "V|Gracias por su compra, vuelva pronto!!!")]
        [InlineData(typeof(EleposImpreV2_2303), "<custom><P700><linea>Uno</linea><linea>Dos</linea></P700></custom>", "V|Uno")]
        public void ComentarioFinalUnaLineaPorCampo(Type tipo, string comentario, string primera)
        {
            using (var d = new DiarioDePrueba())
            {
                Nueva(tipo).imprimeComentarioFinal(comentario, "Vendedor: Juan", "", "F-1", "Caja 1", "", "", "");
                Assert.Equal(new[] { primera, comentario.StartsWith("<") ? "V|Dos" : "V|Vendedor: Juan" }, Enviado(d).Take(2));
                Assert.Equal(comentario.StartsWith("<") ? 2 : 3, Enviado(d).Length);
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void TasaPorcentualYMarcasDeComandoAuxDanElCodigoDeTasa(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.EncabezadoFactura("Ana", "V1", "", "", "1"));
                foreach (string tasa in new[] { "16", "12", "8", "10", "22", "31", "0", "7" })
                    Assert.True(imp.RenglonesFactura(tasa, 1, 1m, "X", "", 0, 0, SinAux));
                Assert.False(imp.RenglonesFactura("abc", 1, 1m, "X", "", 0, 0, SinAux));
                foreach (string marca in new[] { "!", "\"", "#", "E" })
                    Assert.True(imp.RenglonesFactura("16", 1, 1m, "X", "", 0, 0, new Dictionary<string, string> { { "TASA", marca } }));
                string[] tasas = Enviado(d).Where(l => l.StartsWith("N|")).Select(l => l.Split('|')[4]).ToArray();
                // Expected rate codes in sending order: 16 and 12 give 1, and 8 gives 2. 10, 22
                // and 31 give 3, and 0 and 7 give 0. The TASA marks !, ", # and E give 1, 2, 3 and
                // 0. The non-numeric rate abc is refused, and its line is journaled with an empty
                // code and the (NAK) suffix.
                Assert.Equal(new[] { "1", "1", "2", "3", "3", "3", "0", "0", " (NAK)", "1", "2", "3", "0" }, tasas);
            }
        }

        /// <summary>
        /// For 0.5 × 1234.567, EleposImpreV2 prints the price as 1234,57 and the others as 1234,56,
        /// with 61728 cents in all. 1.234 × 2 gives 246 cents though the product is 2.468. The long
        /// description is cut to 19 characters. A zero quantity or price sends the line with (NAK)
        /// and returns false.
        /// </summary>
        [Theory]
        [InlineData(typeof(EleposImpreV2), "0.5", "1234.567", "X", true, "V|X", "N|1|0,500xBs1234,57     |0000061728|1")]
        [InlineData(typeof(EleposImpreV2_2204), "0.5", "1234.567", "X", true, "V|X", "N|1|0,500xBs1234,56     |0000061728|1")]
        [InlineData(typeof(EleposImpreV2_2303), "0.5", "1234.567", "X", true, "V|X", "N|1|0,500xBs1234,56     |0000061728|1")]
        [InlineData(typeof(EleposImpreV2), "1.234", "2", "X", true, "V|X", "N|1|1,234xBs2,00        |0000000246|1")]
        [InlineData(typeof(EleposImpreV2_2204), "1", "2", "Descripcion de mas de veinte", true, "V|Descripcion de mas ", "N|1|1,000xBs2,00        |0000000200|1")]
        [InlineData(typeof(EleposImpreV2), "0", "1.5", "", false, "V|", "N|1|0,000xBs1,50        |0000000000|1 (NAK)")]
        [InlineData(typeof(EleposImpreV2_2303), "1", "0", "Regalo", false, "V|Regalo", "N|1|1,000xBs0,00        |0000000000|1 (NAK)")]
        public void CantidadEnMilesimasYPrecioEnCentimos(Type tipo, string cantidad, string precio, string descripcion, bool aceptado, string texto, string renglon)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana", "V1", "", "", "1");
                Assert.Equal(aceptado, imp.RenglonesFactura("16", decimal.Parse(cantidad, CultureInfo.InvariantCulture), decimal.Parse(precio, CultureInfo.InvariantCulture), descripcion, "", 0, 0, SinAux));
                Assert.Equal(new[] { texto, renglon }, Enviado(d).Skip(Enviado(d).Length - 2));
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void DescuentoDeRenglonYDescuentoYRecargoGlobalesPorTasa(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Factura(imp);
                Assert.True(imp.RenglonesFactura("16", 1, 3m, "Te", "", 10, 0.30m, SinAux));
                Assert.True(imp.CierreFacturaParcial(10, 5, 0, 0));
                // Te is 3.00 with a 0.30 line discount, sent as a [ line. The global fields run by
                // rate code 0, 1, 2, 3, then one more. The 10% discount of 3.25 at code 0 is
                // 0.325, sent as 33. At code 1, 3.00 + 2.70 = 5.70 gives 57. The 5% surcharge on
                // the same bases gives 16 and 29.
                EnOrden(d, "V|Te", "N|1|1,000xBs3,00        |0000000300|1", "V|Descuento 10%", "[|0|1,000xBs0,30        |0000000030|1",
                    "\\|Descuento Global    |000000000033|000000000057|000000000000|000000000000|000000000000",
                    "~|Recargo Global      |000000000016|000000000029|000000000000|000000000000|000000000000");
            }
        }

        // A line whose TASA command names another rate than its percentage is printed at the
        // command's rate, and the global discount falls on that rate.
        [Theory, MemberData(nameof(Modelos))]
        public void DescuentoGlobalSobreLaTasaDelComandoTasa(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana", "V1", "", "", "1");
                Assert.True(imp.RenglonesFactura("16", 1, 3m, "Te", "", 0, 0, new Dictionary<string, string> { { "TASA", "\"" } }));
                Assert.True(imp.CierreFacturaParcial(10, 0, 0, 0));
                // The mark " gives code 2, so the 0.30 discount lands in the third field.
                EnOrden(d, "N|1|1,000xBs3,00        |0000000300|2", "\\|Descuento Global    |000000000000|000000000000|000000000030|000000000000|000000000000");
            }
        }

        [Theory, MemberData(nameof(Modelos))]
        public void DescuentoDeRenglonEnLaNotaDeCredito(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoDevolucion("Ana", "V1", "", "", "7", "01/12/2026 10:30", "", "1");
                Assert.True(imp.RenglonesDevolucion("16", 2, 10m, "Te", "", 15, SinAux));
                // 2 × 10.00 = 20.00 is sent as 2000 cents under R, and its 15% line discount is
                // 3.00, sent as 300.
                EnOrden(d, "R|1|2,000xBs10,00       |0000002000|1", "V|Descuento 15%", "[|0|1,000xBs3,00        |0000000300|1");
            }
        }

        // With no document open the printer refuses the payment and the close, and the model says so.
        [Theory, MemberData(nameof(Modelos))]
        public void CierreRechazadoNoSeDaPorBueno(Type tipo)
        {
            using (new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                // 0 is the failed result of CierreFacturaFinal; a good close returns 1.
                Assert.Equal(0, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", 6.73m, new Dictionary<string, decimal> { { "02", 6.73m } }));
                Assert.False(imp.CierreDevolucion(1, "", "", "", "", "1", "1", "", "", "1", "0"));
            }
        }

        /// <summary>
        /// With the extra amount 6.73 and payment key 20, EleposImpreV2 returns 0 and sends
        /// nothing. 2204 sends an Ä|T line and a Divisas payment. 2303 sends an OT line, the
        /// Divisas payment, an Efectivo payment of 0.20 and a BI IGTF text line.
        /// </summary>
        [Theory]
        [InlineData(typeof(EleposImpreV2), 0, new string[0])]
        [InlineData(typeof(EleposImpreV2_2204), 1, new[] { "\u00c4|T|00000000000673", "P|1|Divisas             |000000000673", "V|Divisas                            06,73", "V|1", "M" })]
        [InlineData(typeof(EleposImpreV2_2303), 1, new[] { "OT|00000000000673", "P|1|Divisas             |000000000673", "P|1|Efectivo            |000000000020", "V|BI IGTF                            06,73", "V|1", "M" })]
        public void CierreConBaseIGTFEnDivisas(Type tipo, int esperado, string[] lineas)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Factura(imp);
                // Counted before the close, so only the close's commands are compared, with blank
                // V| lines left out.
                int antes = Enviado(d).Length;
                Assert.Equal(esperado, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", 6.73m, new Dictionary<string, decimal> { { "20", 6.73m } }, 6.73m));
                Assert.Equal(lineas, Enviado(d).Skip(antes).Where(l => l != "V|"));
            }
        }
    }
}
