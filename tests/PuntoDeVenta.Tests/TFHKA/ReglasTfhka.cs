/*
 * Pins down the formatting and bookkeeping rules of the TFHKA-based printer classes by calling
 * single methods and inspecting the commands they send. It uses Crear and Enviados, imported
 * statically from TrabajosTfhka, so every rule is checked on bare commands with the tfhka: SendCmd
 * prefix removed. The cases cover field widths and truncation, rate codes per model, line and
 * global discounts, status reading, partial payments, running totals, returned lines, auxiliary
 * maps without TASA, credit-note and Dominican headers, and the mode read from S3.
 */
using System.Collections.Generic;
using System.Linq;
using Xunit;
using static PuntoDeVenta.Tests.TFHKA.TrabajosTfhka;

namespace PuntoDeVenta.Tests.TFHKA
{
    /// <summary>The rules the TFHKA jobs rest on: fields, rate codes, discounts, status, the device's answers.</summary>
    public class ReglasTfhka
    {
        /// <summary>
        /// Returns the commands of one RenglonesFactura call for Cafe with an empty auxiliary map;
        /// element 0 is the line itself and any further elements come from that same call, such as
        /// a discount.
        /// </summary>
        private static string[] Renglon(string clase, string tasa, decimal cantidad, decimal precio, decimal descuento)
        {
            using (var d = new DiarioDePrueba())
            {
                Crear(clase).RenglonesFactura(tasa, cantidad, precio, "Cafe", "", descuento, 0, new Dictionary<string, string>());
                return Enviados(d);
            }
        }

        /// <summary>
        /// Worked: price 12.345 becomes 0000001234 (12.34, with the third decimal dropped rather
        /// than rounded) and quantity 2.5 becomes 00002500, between the rate code ! and Cafe.
        /// </summary>
        [Theory]
        [InlineData("TFHKA112")]
        [InlineData("TFHKA350Star")]
        [InlineData("TFHKAOKI")]
        [InlineData("Pantum")]
        [InlineData("TFHKA_SRP280")]
        public void CantidadYPrecioSeTruncanEnSusCampos(string clase)
        {
            // Quantity 5+3 digits, price 8+2 digits, both truncated.
            Assert.StartsWith("!000000123400002500Cafe", Renglon(clase, "!", 2.5m, 12.345m, 0)[0]);
        }

        /// <summary>
        /// Rate codes depend on the model. TFHKA112 maps 16 and 12 to !, 8 to ", 22 to # and 0 to a
        /// space; TFHKA350StarPan maps 7, 10 and 15 to !, " and #, and sends 16 as a space;
        /// TFHKA_TALLY1140 sends 16 as a space. A rate already given as a code character goes out
        /// unchanged.
        /// </summary>
        [Theory]
        [InlineData("TFHKA112", "16", '!')]
        [InlineData("TFHKA112", "12", '!')]
        [InlineData("TFHKA112", "8", '"')]
        [InlineData("TFHKA112", "22", '#')]
        [InlineData("TFHKA112", "0", ' ')]
        [InlineData("TFHKA112", "#", '#')]
        [InlineData("TFHKA350StarPan", "7", '!')]
        [InlineData("TFHKA350StarPan", "10", '"')]
        [InlineData("TFHKA350StarPan", "15", '#')]
        [InlineData("TFHKA350StarPan", "16", ' ')]
        [InlineData("TFHKA_TALLY1140", "16", ' ')]
        [InlineData("TFHKA_TALLY1140", "\"", '"')]
        public void CodigoDeTasa(string clase, string tasa, char codigo)
        {
            Assert.Equal(codigo, Renglon(clase, tasa, 1, 1, 0)[0][0]);
        }

        [Fact]
        public void DescuentoDeRenglonEnPorcentaje()
        {
            // A 10.5% line discount follows the line as p-1050, the percentage in hundredths on
            // four digits; a zero discount sends no second command.
            Assert.Equal("p-1050", Renglon("TFHKA112", "!", 1, 1, 10.5m)[1]);
            Assert.Single(Renglon("TFHKA112", "!", 1, 1, 0));
        }

        /// <summary>
        /// Discount and surcharge are netted into one percentage: 5 and 2 give p-0300, and 2 and 5
        /// give p+0300, each after a 3 and before w. With both at zero, only w is sent.
        /// </summary>
        [Theory]
        [InlineData(5, 2, new[] { "3", "p-0300", "w" })]
        [InlineData(2, 5, new[] { "3", "p+0300", "w" })]
        [InlineData(0, 0, new[] { "w" })]
        public void DescuentoYRecargoGlobalSeNetean(int descuento, int recargo, string[] esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                // The result reports whether any discount or surcharge was given, so false for 0
                // and 0 is the expected outcome, not a failure.
                Assert.Equal(descuento + recargo > 0, Crear("TFHKA112").CierreFacturaParcial(descuento, recargo, 0, 0));
                Assert.Equal(esperado, Enviados(d));
            }
        }

        [Theory]
        [InlineData("TFHKA112")]
        [InlineData("TFHKA350Star")]
        [InlineData("TFHKA350StarPan")]
        [InlineData("TFHKA_SRP280")]
        [InlineData("TFHKA_SRP280Dom")]
        [InlineData("TFHKA_TALLY1140")]
        public void EstatusSanoNoEsError(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                // For each listed class ErrorEstatus returns true here, and the status is read
                // through ReadFpStatus.
                Assert.True(Crear(clase).ErrorEstatus());
                Assert.Contains("tfhka: ReadFpStatus", d.Lineas);
            }
        }

        // 10.00 at 7% (10.70, or 9.63 with a 10% line discount), paid in two parts (in cents).
        [Theory]
        [InlineData(0, 1000, 70)]
        [InlineData(10, 953, 10)]
        public void PagoParcialQueCubreElTotalCierraLaFactura(int descuento, int pago, int resto)
        {
            using (new DiarioDePrueba())
            {
                var imp = Crear("TFHKA350StarPan");
                imp.RenglonesFactura("7", 1, 10, "Cafe", "", descuento, 0, new Dictionary<string, string>());
                // The first payment is 10.00 of 10.70, or 9.53 of 9.63 (10% off 10.00 is 9.00,
                // plus 7% is 9.63). It leaves a balance, so the invoice stays open and the count
                // below is still zero.
                imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "0", pago / 100m, new Dictionary<string, decimal> { { "02", pago / 100m } });
                Assert.Equal("00000000", imp.UltimaFactura());
                // The rest, 0.70 or 0.10, completes the total and closes the invoice, moving
                // UltimaFactura to 00000001.
                imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "0", resto / 100m, new Dictionary<string, decimal> { { "02", resto / 100m } });
                Assert.Equal("00000001", imp.UltimaFactura());
            }
        }

        // 3 x 2.10 at 16% (7.31), with a line discount or surcharge ("p-", "p+") or a global one
        // ("3" and "p-"/"p+", or "p*"/"p#"), all 10%.
        [Theory]
        [InlineData("TFHKA_SRP280Dom", 0, 0, 0, "0000000000731")]
        [InlineData("TFHKA350StarDom", 10, 0, 0, "0000000000658")]
        [InlineData("TFHKA_SRP280Dom", -10, 0, 0, "0000000000804")]
        [InlineData("TFHKA350StarDom", 0, 0, 10, "0000000000804")]
        [InlineData("TFHKA_SRP280Dom", 0, 10, 0, "0000000000658")]
        public void TotalEnCursoDeLaFacturaDominicana(string clase, int descuentoRenglon, int descuento, int recargo, string total)
        {
            using (new DiarioDePrueba())
            {
                var imp = Crear(clase);
                imp.RenglonesFactura("!", 3, 2.10m, "Cafe", "C1", descuentoRenglon, 0, new Dictionary<string, string>());
                imp.CierreFacturaParcial(descuento, recargo, 0, 0);
                // Worked: 3 x 2.10 = 6.30, plus 16% is 7.308, shown as 731 cents; 10% off gives
                // 5.67 and 6.5772, shown as 658; a 10% surcharge gives 6.93 and 8.0388, shown as
                // 804. The total is 13 digits in cents, and a negative line discount yields the
                // surcharge figure.
                Assert.Equal(total, imp.TotalFactEnCurso());
            }
        }

        // A line returned inside the invoice keeps its quantity's thousandths, and a description
        // long only by its trailing spaces is cut after trimming.
        [Theory]
        [InlineData("TFHKADascom230")]
        [InlineData("TFHKAOKI")]
        [InlineData("TFHKAOKI_MEDIA_CARTA")]
        [InlineData("TFHKAPP9")]
        [InlineData("Pantum")]
        public void RenglonDevueltoConFraccionYEspaciosAlFinal(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                // Quantity 1.25 goes out as 00001250, and the description, Cafe plus 130 spaces,
                // ends the last command as just Cafe, trimmed before any length cut.
                Crear(clase).DevuelveRenglon("16", 1.25m, 2, "Cafe" + new string(' ', 130), "", 0);
                Assert.EndsWith("00001250Cafe", Enviados(d).Last());
            }
        }

        // Auxiliary commands without TASA: the line goes out exempt, not under the text of the
        // command sent before it.
        [Theory]
        [InlineData("TFHKA350Star")]
        [InlineData("TFHKADascom230")]
        [InlineData("TFHKAOKI")]
        [InlineData("TFHKAPP9")]
        [InlineData("TFHKA_SRP280")]
        [InlineData("TFHKA_TALLY1140")]
        public void AuxiliaresSinTasaVanExentos(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // The map has FLAG1 but no TASA key. Although both calls pass 16, the sale line
                // must start with the exempt space and a 0 price digit, and the return must start
                // with d and code 0.
                var aux = new Dictionary<string, string> { { "FLAG1", "2" } };
                imp.RenglonesFactura("16", 1, 1, "Cafe", "", 0, 0, aux);
                imp.RenglonesDevolucion("16", 1, 1, "Pan", "", 0, aux);
                Assert.StartsWith(" 0", Enviados(d)[0]);
                Assert.StartsWith("d00", Enviados(d)[1]);
            }
        }

        // A credit note for a name over 30 characters: its rest on line 01, the address below it;
        // from a custom block, the first line is the client and the third the RIF.
        [Theory]
        [InlineData("TFHKADascom230")]
        [InlineData("TFHKAPP9")]
        [InlineData("TFHKA_SRP280")]
        [InlineData("TFHKA_TALLY1140")]
        public void EncabezadoDeNotaDeCredito(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // For a 32-character name, 30 N go after iS* and the remaining NN on i01, then the
                // RIF on iR* and the address on i02 with the Dirc: prefix.
                imp.EncabezadoDevolucion(new string('N', 32), "V1", "Av 1", "555", "F1", "2026-12-1510:00", "Z1", "7");
                Assert.Equal(new[] { "iS*" + new string('N', 30), "i01NN", "iR*V1", "i02Dirc: Av 1" }, Enviados(d).Take(4));
            }
            using (var d = new DiarioDePrueba())
            {
                // Builds three blocks, I100, I105 and I109, each holding the linea entries Ana,
                // Caracas and V1, which are then wrapped in custom and passed as the address.
                string[] lineas = new[] { "I100", "I105", "I109" }.Select(e => "<" + e + "><linea>Ana</linea><linea>Caracas</linea><linea>V1</linea></" + e + ">").ToArray();
                var imp = Crear(clase);
                imp.EncabezadoDevolucion("", "", "<custom>" + string.Concat(lineas) + "</custom>", "", "", "", "", "");
                // The invoice header reads the same custom block on the classes that take it here.
                // Distinct keeps first occurrences in order and folds the repeats, so the headers
                // together must yield exactly iS*Ana, i01Caracas and iR*V1.
                if (clase != "TFHKA_SRP280" && clase != "TFHKA_TALLY1140")
                    imp.EncabezadoFactura("", "", "<custom>" + string.Concat(lineas) + "</custom>", "", "");
                Assert.Equal(new[] { "iS*Ana", "i01Caracas", "iR*V1" }, Enviados(d).Distinct());
            }
        }

        // An address long only by its surrounding spaces goes whole on line 01, on the invoice and
        // on the credit note of the Dominican models.
        [Theory]
        [InlineData("TFHKA350StarDom")]
        [InlineData("TFHKA_SRP280Dom")]
        public void DireccionLargaSoloPorSusEspacios(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                string direccion = "Av 1" + new string(' ', 40);
                // The address is Av 1 followed by 40 spaces. Exactly two commands must equal i01Av
                // 1, one from each header, so the spaces are dropped instead of making the address
                // count as long.
                Assert.True(imp.EncabezadoFactura("Ana", "V1", direccion, "555", "1", "01", "B0100000001", ""));
                Assert.True(imp.EncabezadoDevolucion("Ana", "V1", direccion, "555", "A1", "15/12/2026 10:00", "Z1", "1", "3", "B0400000001", "B0100000001", "", "A1"));
                Assert.Equal(2, Enviados(d).Count(l => l == "i01Av 1"));
            }
        }

        // A name over 30 characters goes on on line 00 from its 31st character, on the invoice and
        // on the credit note.
        [Fact]
        public void NombreLargoSigueEnLaLineaCeroDesdeSuCaracter31()
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear("TFHKA350StarDom");
                string cliente = "Maria Fernanda Gonzalez Rodriguez de la Torre";
                Assert.True(imp.EncabezadoFactura(cliente, "V1", "Av 1", "555", "1", "01", "B0100000001", ""));
                Assert.True(imp.EncabezadoDevolucion(cliente, "V1", "Av 1", "555", "A1", "15/12/2026 10:00", "Z1", "1", "3", "B0400000001", "B0100000001", "", "A1"));
                // Characters 1 to 30 of the name are Maria Fernanda Gonzalez Rodrig, so from the
                // 31st the rest is uez de la Torre, which each header sends once on i00.
                Assert.Equal(2, Enviados(d).Count(l => l == "i00uez de la Torre"));
            }
        }

        [Fact]
        public void ModoSeLeeDeS3()
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear("TFHKA_SRP280Dom");
                // TFHKA_SRP280Dom reports mode 04, read from the S3 report uploaded to
                // nombreS3.txt.
                Assert.Equal("04", imp.ModoImpre());
                Assert.Contains("tfhka: UploadReportCmd S3 nombreS3.txt", d.Lineas);
            }
        }
    }
}
