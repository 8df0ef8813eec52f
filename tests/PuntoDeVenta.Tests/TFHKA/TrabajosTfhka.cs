/*
 * Runs every printer job across the eleven TFHKA-based classes, builds each class by reflection,
 * and checks the commands it sends and the counters it reports afterward. Crear finds a type by
 * simple name in the assembly of Impresora.Impresora and constructs it with COM1. Enviados keeps
 * only SendCmd lines with their prefix stripped, and Numero parses counters so that their widths
 * do not matter. Todas feeds Clases to the MemberData tests, InlineData tests list the classes
 * whose output differs, and ReglasTfhka reuses Crear and Enviados.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace PuntoDeVenta.Tests.TFHKA
{
    /// <summary>The printer jobs of the drivers over TFHKADIR.Tfhka, as the example calls them.</summary>
    public class TrabajosTfhka
    {
        /// <summary>
        /// Class names looked up by reflection; each must match exactly one type name in the
        /// assembly, or Crear fails.
        /// </summary>
        public static readonly string[] Clases =
        {
            "TFHKA112", "TFHKA350Star", "TFHKA350StarPan", "TFHKADascom230", "TFHKAOKI", "TFHKAOKI_MEDIA_CARTA",
            "TFHKAPP9", "Pantum", "TFHKA_SRP280", "TFHKA_SRP280Dom", "TFHKA_TALLY1140",
        };

        public static IEnumerable<object[]> Todas()
        {
            // Yields one single-argument row per name, the shape MemberData needs to run a theory
            // once per class.
            return Clases.Select(c => new object[] { c });
        }

        internal static global::Impresora.Impresora Crear(string clase)
        {
            // Single throws if no type, or more than one type in any namespace, has this simple
            // name; the instance is then built through a constructor taking one string, here the
            // port COM1.
            Type tipo = typeof(global::Impresora.Impresora).Assembly.GetTypes().Single(t => t.Name == clase);
            return (global::Impresora.Impresora)Activator.CreateInstance(tipo, "COM1");
        }

        internal static string[] Enviados(DiarioDePrueba d)
        {
            // Strips the 15-character prefix tfhka: SendCmd plus its space, so tests compare bare
            // commands such as I0X; other log lines, like ReadFpStatus or UploadReportCmd, are
            // dropped.
            return d.Lineas.Where(l => l.StartsWith("tfhka: SendCmd ")).Select(l => l.Substring(15)).ToArray();
        }

        private static int Numero(string contador)
        {
            // int.Parse makes 00000001 and 1 equal, so counters of different widths compare alike;
            // an empty or non-numeric counter throws FormatException.
            return int.Parse(contador);
        }

        /// <summary>
        /// The same invoice as the other printer tests: 2 Cafe at 1.50 and 1 exempt Pan at 3.25.
        /// The payment command differs by class: 101, or 201 or 202 followed by the total in 12
        /// digits of cents, or f01 with zeros for Pantum.
        /// </summary>
        [Theory]
        [InlineData("TFHKA112", "16", "!000000015000002000Cafe", "101")]
        [InlineData("TFHKA350Star", "16", "!000000015000002000Cafe", "202000000000673")]
        [InlineData("TFHKA350StarPan", "7", "!000000015000002000Cafe", "201000000000646")]
        [InlineData("TFHKADascom230", "16", "!000000015000002000Cafe", "202000000000673")]
        [InlineData("TFHKAOKI", "16", "!000000015000002000Cafe", "202000000000673")]
        [InlineData("TFHKAOKI_MEDIA_CARTA", "16", "!000000015000002000Cafe", "201000000000673")]
        [InlineData("TFHKAPP9", "16", "!000000015000002000Cafe", "101")]
        [InlineData("Pantum", "16", "!000000015000002000Cafe", "f01000000000000")]
        [InlineData("TFHKA_SRP280", "!", "!000000015000002000Cafe", "202000000000673")]
        [InlineData("TFHKA_SRP280Dom", "!", "!0000000150000002000||Cafe", "202000000000673")]
        [InlineData("TFHKA_TALLY1140", "!", "!000000015000002000Cafe", "202000000000673")]
        public void Factura(string clase, string tasa, string renglon, string pago)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // TFHKA350StarPan takes rate 7, so its total is 3.00 x 1.07 = 3.21 plus 3.25, or
                // 6.46; the others apply 16%, giving 3.48 plus 3.25, or 6.73.
                decimal total = clase == "TFHKA350StarPan" ? 6.46m : 6.73m;
                var sinAux = new Dictionary<string, string>();
                // TFHKA_SRP280Dom gets the eight-argument header with its extra fields, and the
                // others the five-argument one.
                Assert.True(clase == "TFHKA_SRP280Dom"
                    ? imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1", "01", "B0100000001", "")
                    : imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
                Assert.True(imp.RenglonesFactura(tasa, 2, 1.50m, "Cafe", "", 0, 0, sinAux));
                Assert.True(imp.RenglonesFactura("0", 1, 3.25m, "Pan", "", 0, 0, sinAux));
                Assert.True(imp.CierreFacturaParcial(0, 0, 0, 0));
                Assert.Equal(1, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", total, new Dictionary<string, decimal> { { "02", total } }));
                Assert.Equal(1, Numero(imp.UltimaFactura()));

                string[] enviados = Enviados(d);
                Assert.Contains(enviados, c => c.Contains("Ana Perez"));
                Assert.Contains(enviados, c => c.Contains("V123456789"));
                Assert.Contains(enviados, c => c.StartsWith(renglon));
                // The Pan line is accepted in either layout: the usual 18 digits before the name,
                // or TFHKA_SRP280Dom's 19 digits and || separator.
                Assert.Contains(enviados, c => c.StartsWith(" 000000032500001000Pan") || c.StartsWith(" 0000000325000001000||Pan"));
                Assert.Contains(pago, enviados);
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void Devolucion(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                bool dom = clase == "TFHKA_SRP280Dom";
                // TFHKA_SRP280Dom takes the thirteen-argument credit-note header, and the others
                // the eight-argument one.
                Assert.True(dom
                    ? imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "00000001", "15/12/2026 10:00", "Z1B", "1", "04", "B0400000001", "B0100000001", "", "1")
                    : imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "00000001", "15/12/2026 10:00", "Z1B", "1"));
                Assert.True(imp.RenglonesDevolucion("!", 1, 1.50m, "Cafe", "", 0, new Dictionary<string, string>()));
                Assert.True(imp.CierreDevolucionParcial(0, 0, 0, 0));
                Assert.True(imp.CierreDevolucion(1, "", "", "", "", "00000001", "1", "", "", "1", "0"));
                // The credit note raises UltimaNC to 1 and leaves the invoice count at 0.
                Assert.Equal(1, Numero(imp.UltimaNC()));
                Assert.Equal(0, Numero(imp.UltimaFactura()));

                string[] enviados = Enviados(d);
                Assert.Contains(enviados, c => c.Contains("Ana Perez"));
                // The returned line starts with d, then a rate code at index 1, then price and
                // quantity digits; TFHKA_SRP280Dom instead sends it like a sale line beginning
                // with !.
                Assert.Contains(enviados, c => dom ? c.StartsWith("!0000000150000001000||Cafe") : c.StartsWith("d") && c.Substring(2).StartsWith("000000015000001000Cafe"));
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void ReporteX(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(Crear(clase).ReporteX());
                // The X report is the single command I0X and nothing else.
                Assert.Equal(new[] { "I0X" }, Enviados(d));
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void ReporteZ(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                Assert.True(imp.ReporteZ());
                // Single requires exactly one command, of which only the I0Z start is fixed, and
                // UltimoZ becomes 1.
                Assert.StartsWith("I0Z", Enviados(d).Single());
                Assert.Equal(1, Numero(imp.UltimoZ()));
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void DocumentoNoFiscal(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                Assert.True(imp.AbreDocumentoNOFiscal());
                Assert.True(imp.RenglonDocumentoNOFiscal("Hola"));
                Assert.True(imp.CierreDocumentoNOFiscal("Fin"));
                string[] enviados = Enviados(d);
                // The text after 800 in the opening command varies by class, so only its prefix is
                // checked; the line and the closing follow as 800Hola and 810Fin.
                Assert.StartsWith("800", enviados[0]);
                Assert.Equal(new[] { "800Hola", "810Fin" }, enviados.Skip(1));
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void AnularFactura(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                imp.RenglonesFactura("!", 1, 1, "Cafe", "", 0, 0, new Dictionary<string, string>());
                Assert.True(imp.AnularFactura());
                // The void must be the last command sent, after the line, and no invoice is
                // counted.
                Assert.Equal("7", Enviados(d).Last());
                Assert.Equal(0, Numero(imp.UltimaFactura()));
            }
        }

        [Theory]
        [InlineData("TFHKA112", false)]
        [InlineData("TFHKA350Star", true)]
        [InlineData("TFHKA350StarPan", true)]
        [InlineData("TFHKADascom230", true)]
        [InlineData("TFHKAOKI", true)]
        [InlineData("TFHKAOKI_MEDIA_CARTA", true)]
        [InlineData("TFHKAPP9", false)]
        [InlineData("Pantum", true)]
        [InlineData("TFHKA_SRP280", false)]
        [InlineData("TFHKA_SRP280Dom", false)]
        [InlineData("TFHKA_TALLY1140", false)]
        public void AbrirGaveta(string clase, bool envia)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(Crear(clase).AbrirGaveta());
                // AbrirGaveta returns true on every class, but only six of the eleven send w and
                // the rest send nothing.
                Assert.Equal(envia ? new[] { "w" } : new string[0], Enviados(d));
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void LimpiaBuffer(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(Crear(clase).LimpiaBuffer());
                // Every class sends exactly one command, e.
                Assert.Equal(new[] { "e" }, Enviados(d));
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void Consultas(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                Assert.True(imp.ProbarConexion());
                // Serial numbers come back in three forms: Z000123456789 for TFHKA350StarPan,
                // Z56789 for TFHKA_SRP280Dom and Z123456789 for the rest. All counters start at 0.
                Assert.Equal(clase == "TFHKA350StarPan" ? "Z000123456789" : clase == "TFHKA_SRP280Dom" ? "Z56789" : "Z123456789", imp.SerialImpre());
                Assert.Equal(0, Numero(imp.UltimaFactura()));
                Assert.Equal(0, Numero(imp.UltimaNC()));
                Assert.Equal(0, Numero(imp.UltimoZ()));
                Assert.Contains("tfhka: CheckFprinter", d.Lineas);
                // The S1 report goes to nombreS1.txt on TFHKA_SRP280Dom and to nombre.txt
                // elsewhere.
                Assert.Contains("tfhka: UploadReportCmd S1 " + (clase == "TFHKA_SRP280Dom" ? "nombreS1.txt" : "nombre.txt"), d.Lineas);
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void Reimprimir(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                Assert.True(imp.ReimprimirFactura("00000012"));
                Assert.True(imp.ReimprimirNotaDeCredito("00000034"));
                // The eight-digit number is sent twice in seven digits each: 00000012 gives RF
                // followed by 0000012 and 0000012, and credit notes use RC the same way.
                Assert.Equal(new[] { "RF00000120000012", "RC00000340000034" }, Enviados(d));
            }
        }

        [Theory]
        [MemberData(nameof(Todas))]
        public void ComentarioDeRenglon(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(Crear(clase).RenglonesComentario("Sin azucar"));
                // A line comment is @ followed by the text, sent as one command for this short
                // text.
                Assert.Equal(new[] { "@Sin azucar" }, Enviados(d));
            }
        }

        [Theory]
        [InlineData("TFHKA112")]
        [InlineData("TFHKA350Star")]
        [InlineData("TFHKA350StarPan")]
        [InlineData("TFHKADascom230")]
        [InlineData("TFHKAPP9")]
        [InlineData("TFHKA_SRP280")]
        [InlineData("TFHKA_SRP280Dom")]
        [InlineData("TFHKA_TALLY1140")]
        public void ComentarioFinalNoSoportado(string clase)
        {
            using (new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // On these eight classes ManejaComentarioFinal is false, and both
                // imprimeComentarioFinal and MensajeError throw NotImplementedException; TFHKAOKI,
                // TFHKAOKI_MEDIA_CARTA and Pantum are not listed.
                Assert.False(imp.ManejaComentarioFinal());
                Assert.Throws<NotImplementedException>(() => imp.imprimeComentarioFinal("Gracias", "", "", "", "", "", "", ""));
                Assert.Throws<NotImplementedException>(() => imp.MensajeError());
            }
        }
    }
}
