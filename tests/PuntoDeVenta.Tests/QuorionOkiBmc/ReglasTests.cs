/*
 * Checks the formatting and refusal rules of the Quorion, OkiDominicana and BMCCAMEL drivers
 * against the raw commands they leave in the test journal. Drivers come from TrabajosTests.Crear,
 * given the class name as a string. Abierta adds an open invoice for tests that start at the
 * lines. Most tests drive one job, then match a journal line by its ending, because each printer's
 * lines carry their own prefix, such as quorion or FPctrl. The theories spell out each printer's
 * codes and number layouts, and the last tests cover what each printer does with no document open.
 */
using System.Globalization;
using System.Linq;
using Impresora;
using Xunit;
using static PuntoDeVenta.Tests.QuorionOkiBmc.TrabajosTests;

namespace PuntoDeVenta.Tests.QuorionOkiBmc
{
    /// <summary>The rules the jobs of Quorion, OkiDominicana and BMCCAMEL rest on.</summary>
    public class ReglasTests
    {
        /// <summary>
        /// Parses with the invariant culture so that the dot in the test data is always the decimal
        /// point, whatever the machine's culture.
        /// </summary>
        private static decimal D(string texto)
        {
            return decimal.Parse(texto, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Fails the test at once if the header is refused, so the later asserts judge only the
        /// line or close under test.
        /// </summary>
        private static Impresora.Impresora Abierta(string clase)
        {
            var imp = Crear(clase);
            Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
            return imp;
        }

        // Prices and quantities as each printer takes them: Quorion cuts the price to hundredths and
        // sends the quantity with its decimals, OKI rounds to hundredths and thousandths, BMCCAMEL
        // cuts to 8+2 and 5+3 digits; long descriptions are cut to 25 (Quorion) or 36 (BMCCAMEL)
        // characters.
        [Theory]
        [InlineData("Quorion", "2.7", "12.345", "Cafe con leche y canela en taza", "quorion: SendCommand F2 3;\"Cafe con leche y canela e\";1234;1;2.7")]
        [InlineData("OkiDominicana", "2.5", "12.345", "Cafe", "\"Cafe\" \"2500\" \"1234\" \"16\"")]
        [InlineData("BMCCAMEL", "1.25", "15.678", "Cafe con leche y canela en taza grande y fria", "FPctrl: SendCmd !000000156700001250Cafe con leche y canela en taza gran")]
        public void FormatoDePrecioCantidadYDescripcion(string clase, string cantidad, string precio, string descripcion, string enviado)
        {
            using (var d = new DiarioDePrueba())
            {
                // For BMCCAMEL, 1.25 and 15.678 become 00001250 and 0000001567, and rate 16's code
                // ! leads the command.
                Assert.True(Abierta(clase).RenglonesFactura("16", D(cantidad), D(precio), descripcion, "", 0, 0, SinAux));
                Assert.Contains(d.Lineas, l => l.EndsWith(enviado));
            }
        }

        /// <summary>
        /// Quorion sends 16, 9, 22 and exento as 1, 2, 3 and 4 in the field before the quantity.
        /// OKI sends rate 2 as 2 but 16.5 as 0. BMCCAMEL starts a sale line with ! for 16, a double
        /// quote for 8, # for 22 and a space for exento, and passes ! through. It starts a refund
        /// line with d2 for 8 and d0 for 0, and passes d3 through.
        /// </summary>
        [Theory]
        [InlineData("Quorion", false, "9", "quorion: SendCommand F2 3;\"Cafe\";150;2;1")]
        [InlineData("Quorion", false, "22", "quorion: SendCommand F2 3;\"Cafe\";150;3;1")]
        [InlineData("Quorion", false, "exento", "quorion: SendCommand F2 3;\"Cafe\";150;4;1")]
        [InlineData("OkiDominicana", false, "2", "\"Cafe\" \"1000\" \"150\" \"2\"")]
        [InlineData("OkiDominicana", false, "16.5", "\"Cafe\" \"1000\" \"150\" \"0\"")]
        [InlineData("BMCCAMEL", false, "8", "FPctrl: SendCmd \"000000015000001000Cafe")]
        [InlineData("BMCCAMEL", false, "22", "FPctrl: SendCmd #000000015000001000Cafe")]
        [InlineData("BMCCAMEL", false, "!", "FPctrl: SendCmd !000000015000001000Cafe")]
        [InlineData("BMCCAMEL", false, "exento", "FPctrl: SendCmd  000000015000001000Cafe")]
        [InlineData("BMCCAMEL", true, "8", "FPctrl: SendCmd d2000000015000001000Cafe")]
        [InlineData("BMCCAMEL", true, "0", "FPctrl: SendCmd d0000000015000001000Cafe")]
        [InlineData("BMCCAMEL", true, "d3", "FPctrl: SendCmd d3000000015000001000Cafe")]
        public void CodigoDeTasa(string clase, bool devolucion, string tasa, string enviado)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // A refund needs its own header against invoice 00000007 before
                // RenglonesDevolucion has a document.
                if (devolucion)
                {
                    imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "00000007", "01/12/2026", "", "3");
                    Assert.True(imp.RenglonesDevolucion(tasa, 1, 1.50m, "Cafe", "", 0, SinAux));
                }
                else
                {
                    imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                    Assert.True(imp.RenglonesFactura(tasa, 1, 1.50m, "Cafe", "", 0, 0, SinAux));
                }
                Assert.Contains(d.Lineas, l => l.EndsWith(enviado));
            }
        }

        [Fact]
        public void TasaDeBmcDesdeComandoAux()
        {
            using (var d = new DiarioDePrueba())
            {
                // The TASA entry overrides the rate argument: rate 16 alone would give !, but the
                // line goes out with #.
                var aux = new System.Collections.Generic.Dictionary<string, string> { { "TASA", "#" } };
                Assert.True(Abierta("BMCCAMEL").RenglonesFactura("16", 1, 1.50m, "Cafe", "", 0, 0, aux));
                Assert.Contains("FPctrl: SendCmd #000000015000001000Cafe", d.Lineas);
            }
        }

        // Line discount, then global discount and surcharge: Quorion sends each, BMCCAMEL nets the
        // global two into one "p-"/"p+", OKI takes the line one off the price and pays the subtotal.
        [Theory]
        [InlineData("Quorion", "10", "5", "2", "quorion: SendCommand F2 6;;1;Descuento % - ;1000;;46",
            "quorion: SendCommand F2 6;;1;Descuento Global % - ;500;;567", "quorion: SendCommand F2 6;;2;Recargo Global % - ;200;;2567")]
        [InlineData("BMCCAMEL", "12.345", "10", "3", "FPctrl: SendCmd p-1234", "FPctrl: SendCmd 3", "FPctrl: SendCmd p-0700")]
        [InlineData("BMCCAMEL", "0", "2", "5", "FPctrl: SendCmd 3", "FPctrl: SendCmd p+0300")]
        [InlineData("OkiDominicana", "10", "10", "3", "vmaxfpi: SendSerialMessage 0a05 0000 \"001\" \"157\" \"\" \"\" \"\"")]
        public void DescuentosYRecargos(string clase, string descuento, string descuentoGlobal, string recargoGlobal, params string[] esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                // Quorion sends each percentage times 100 (10 as 1000, 5 as 500, 2 as 200).
                // BMCCAMEL cuts 12.345 to p-1234 and nets a 10 discount with a 3 surcharge to
                // p-0700, or 2 and 5 to the surcharge p+0300, each after the subtotal command 3.
                var imp = Abierta(clase);
                Assert.True(imp.RenglonesFactura("16", 1, 1.50m, "Cafe", "", D(descuento), 0, SinAux));
                Assert.True(imp.CierreFacturaParcial(D(descuentoGlobal), D(recargoGlobal), 0, 0));
                // Keeps only the lines after the one carrying Cafe and drops OKI's 0a03 lines, so
                // only the adjustments remain; for Quorion, only the F2 6 commands are compared.
                var enviados = d.Lineas.SkipWhile(l => !l.Contains("Cafe")).Skip(1).Where(l => !l.Contains("0a03")).ToArray();
                Assert.Equal(esperado, clase == "Quorion" ? enviados.Where(l => l.Contains("F2 6")) : enviados);
            }
        }

        // BMCCAMEL: a line returned inside the invoice keeps its quantity's thousandths and a
        // description long only by its trailing spaces is cut after trimming; auxiliary commands
        // without TASA send the line exempt. OKI takes a returned line's discount off its price.
        [Fact]
        public void RenglonesDevueltosYAuxiliaresSinTasa()
        {
            using (var d = new DiarioDePrueba())
            {
                var aux = new System.Collections.Generic.Dictionary<string, string> { { "FLAG1", "2" } };
                var imp = Abierta("BMCCAMEL");
                // 1.25 keeps its thousandths as 00001250. The description, Cafe followed by 40
                // spaces, is trimmed to Cafe before any cut, so it is not cut at 36.
                imp.DevuelveRenglon("16", 1.25m, 2, "Cafe" + new string(' ', 40), "", 0);
                Assert.EndsWith("00001250Cafe", d.Lineas.Last());
                imp.RenglonesFactura("16", 1, 1, "Cafe", "", 0, 0, aux);
                imp.RenglonesDevolucion("16", 1, 1, "Pan", "", 0, aux);
                // With FLAG1 but no TASA, the sale line is second to last and starts with the
                // space code for exempt, and the refund line starts with d0.
                Assert.StartsWith("FPctrl: SendCmd  0", d.Lineas[d.Lineas.Length - 2]);
                Assert.StartsWith("FPctrl: SendCmd d00", d.Lineas.Last());
                // OKI sells 10 less 15% as 850: the discount comes off the price, not as a
                // separate line.
                Abierta("OkiDominicana").RenglonesDevolucion("16", 1, 10, "Pan", "", 15, SinAux);
                Assert.Contains("\"Pan\" \"1000\" \"850\" \"16\"", d.Lineas.Last());
            }
        }

        [Fact]
        public void PieDelDecreto3085DeBmcSoloSinAjustes()
        {
            using (var d = new DiarioDePrueba())
            {
                // With no discount or surcharge and the DECRETO3085 marker, the close sends the
                // subtotal 3 and then footer lines i00 and i01 right after the i06 line, and
                // nothing follows them.
                Assert.True(Abierta("BMCCAMEL").CierreFacturaParcialInterno(0, 0, 0, 0, "DECRETO3085"));
                Assert.Equal(new[] { "FPctrl: SendCmd 3", "FPctrl: SendCmd i00SE APLICARA REBAJA DEL I.V.A.", "FPctrl: SendCmd i01SEGUN DECRETO 3.085/G.0.41.239" },
                    d.Lineas.SkipWhile(l => !l.Contains("i06Numero")).Skip(1));
            }
        }

        /// <summary>
        /// A long address is split over i03, after a Dirc: label, and i04, each carrying 29
        /// characters of it. A custom block tagged I201 puts its linea entries on i01 and i02
        /// instead.
        /// </summary>
        [Theory]
        [InlineData("Av. Francisco de Miranda, Torre Europa, piso 12, oficina 12-B, Chacao",
            "i03Dirc: Av. Francisco de Miranda, Tor", "i04re Europa, piso 12, oficina 1")]
        [InlineData("<custom><I201><linea>Cliente: Ana</linea><linea>RIF: V1</linea></I201></custom>", "i01Cliente: Ana", "i02RIF: V1")]
        public void EncabezadoDeBmc(string direccion, params string[] esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(new BMCCAMEL().EncabezadoFactura("Ana Perez", "V123456789", direccion, "", "1"));
                foreach (string linea in esperado)
                    Assert.Contains("FPctrl: SendCmd " + linea, d.Lineas);
            }
        }

        // The printer refuses a line of zero quantity, and takes one with an empty description.
        [Theory]
        [InlineData("Quorion")]
        [InlineData("OkiDominicana")]
        [InlineData("BMCCAMEL")]
        public void RenglonSinCantidadRechazado(string clase)
        {
            using (new DiarioDePrueba())
            {
                var imp = Abierta(clase);
                Assert.False(imp.RenglonesFactura("16", 0, 1.50m, "Cafe", "", 0, 0, SinAux));
                Assert.True(imp.RenglonesFactura("16", 1, 1.50m, "", "", 0, 0, SinAux));
            }
        }

        // A refund line keeps its quantity's decimals, as a sale line does.
        [Fact]
        public void QuorionDevuelveCantidadesConDecimales()
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear("Quorion");
                Assert.True(imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "00000007", "01/12/2026", "", "3"));
                // As with 2.7 and 1 on sale lines, the quantity 0.5 goes out unpadded after the
                // rate code 1.
                Assert.True(imp.RenglonesDevolucion("16", 0.5m, 1.50m, "Cafe", "", 0, SinAux));
                Assert.Contains("quorion: SendCommand F2 3;\"Cafe\";150;1;0.5", d.Lineas);
            }
        }

        [Fact]
        public void QuorionNoDaPorBuenoUnRenglonRechazadoConDescuento()
        {
            using (new DiarioDePrueba())
                Assert.False(Abierta("Quorion").RenglonesFactura("16", 0, 1.50m, "Cafe", "", 10, 0, SinAux));
        }

        // With no document open the printer refuses subtotals and closes: Quorion reports it, OKI
        // gives the printer's error code, BMCCAMEL reports the refused closes but not the
        // subtotal. It refuses lines too, but on BMCCAMEL's printer the first line opens the
        // invoice.
        [Theory]
        [InlineData("Quorion", false, 0, false)]
        [InlineData("OkiDominicana", false, 1, false)]
        [InlineData("BMCCAMEL", true, 0, true)]
        public void SinDocumentoAbierto(string clase, bool parcial, int cierre, bool renglon)
        {
            using (new DiarioDePrueba())
            {
                // On all three printers the credit note close answers false and UltimaFactura
                // stays at 00000000. The line is tried only after the refused closes.
                var imp = Crear(clase);
                Assert.Equal(parcial, imp.CierreFacturaParcial(0, 0, 0, 0));
                Assert.Equal(cierre, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "0", 1.74m, null));
                Assert.False(imp.CierreDevolucion(1, "", "", "", "", "1", "1", "", "", "1", "0"));
                Assert.Equal("00000000", imp.UltimaFactura());
                Assert.Equal(renglon, imp.RenglonesFactura("16", 1, 1.50m, "Cafe", "", 0, 0, SinAux));
            }
        }
    }
}
