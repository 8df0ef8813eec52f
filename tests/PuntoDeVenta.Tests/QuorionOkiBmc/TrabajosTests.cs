/*
 * Drives the Quorion, OkiDominicana and BMCCAMEL printer classes through invoices, credit notes, X
 * and Z reports, non-fiscal documents, voids, the drawer, buffer clearing, queries, reprints and
 * comments, and checks the text lines each call leaves in a DiarioDePrueba. Each test opens a
 * DiarioDePrueba in a using block, builds a fresh printer with Crear, makes its calls and then
 * reads d.Lineas. Facturar and SinAux are shared by the invoice, void and query tests. Contiene
 * checks only that lines are present, while the non-fiscal, drawer and comment tests compare the
 * whole sequence after dropping lines that contain IPPort.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Impresora;
using Xunit;

namespace PuntoDeVenta.Tests.QuorionOkiBmc
{
    /// <summary>The printer jobs of Quorion, OkiDominicana and BMCCAMEL, called as the example calls them.</summary>
    public class TrabajosTests
    {
        /// <summary>
        /// Empty auxiliary map passed as the last argument of every line call here, so no auxiliary
        /// commands are expected; being static and shared by all tests, it must stay empty for the
        /// expected strings to hold.
        /// </summary>
        internal static readonly Dictionary<string, string> SinAux = new Dictionary<string, string>();

        /// <summary>
        /// Maps a class name from the test data to a new printer instance; any name other than
        /// Quorion or OkiDominicana, a misspelt one included, yields a BMCCAMEL.
        /// </summary>
        internal static Impresora.Impresora Crear(string clase)
        {
            switch (clase)
            {
                case "Quorion": return new Quorion();
                case "OkiDominicana": return new OkiDominicana();
                default: return new BMCCAMEL();
            }
        }

        /// <summary>An invoice for Ana Perez: 2 Cafe at 1.50 with 16%, 1 Pan at 3.25 exempt, paid in cash.</summary>
        internal static int Facturar(Impresora.Impresora imp)
        {
            // Every step must return true; the header's last argument "1" is the invoice number,
            // printed by Quorion as N.Fact: 1 and by BMCCAMEL as Numero: 1.
            Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
            Assert.True(imp.RenglonesFactura("16", 2, 1.50m, "Cafe", "", 0, 0, SinAux));
            Assert.True(imp.RenglonesFactura("0", 1, 3.25m, "Pan", "", 0, 0, SinAux));
            Assert.True(imp.CierreFacturaParcial(0, 0, 0, 0));
            // The paid amount is the invoice total: 2 x 1.50 = 3.00, plus 16% gives 3.48, plus the
            // exempt 3.25 gives 6.73, paid entirely under key "02". The returned int is passed up
            // unchecked; Factura expects 1 for Quorion and BMCCAMEL and 0 for OkiDominicana.
            return imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", 6.73m, new Dictionary<string, decimal> { { "02", 6.73m } });
        }

        /// <summary>
        /// Passes when each expected line appears somewhere in the log, in any order and with extra
        /// lines allowed.
        /// </summary>
        internal static void Contiene(DiarioDePrueba d, string[] esperado)
        {
            foreach (string linea in esperado)
                Assert.Contains(linea, d.Lineas);
        }

        /// <summary>
        /// The expected lines show each protocol's form of the same invoice: Quorion sends prices
        /// in cents with 16% as code 1 and exempt as 4; OkiDominicana sends the quantity in
        /// thousandths (2 as 2000) and the rate as given; BMCCAMEL sends the rate code (! for 16, a
        /// space for 0), a 10-digit price and an 8-digit quantity before the description.
        /// </summary>
        [Theory]
        [InlineData("Quorion", 1, "quorion: SendCommand F2 1;0;3;\"RIF: V123456789\";\"Nombre: Ana Perez\";\"Direccion: \";\"Telefono: \";\"N.Fact: 1\"",
            "quorion: SendCommand F2 3;\"Cafe\";150;1;2", "quorion: SendCommand F2 3;\"Pan\";325;4;1", "quorion: SendCommand F2 4", "quorion: SendCommand F2 2;673;1;;")]
        [InlineData("OkiDominicana", 0, "vmaxfpi: SendSerialMessage 0a01 0000 \"00\" \"\" \"00000001\" \"0001\" \"1\" \"Ana Perez\" \"V123456789\" \"\"",
            "vmaxfpi: SendSerialMessage 0a02 0000 \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"Cafe\" \"2000\" \"150\" \"16\"",
            "vmaxfpi: SendSerialMessage 0a02 0000 \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"Pan\" \"1000\" \"325\" \"0\"",
            "vmaxfpi: SendSerialMessage 0a03 0000", "vmaxfpi: SendSerialMessage 0a05 0000 \"001\" \"673\" \"\" \"\" \"\"",
            "vmaxfpi: SendSerialMessage 0a06 0000 \"1\" \"\" \"2\" \"\" \"3\" \"\"")]
        [InlineData("BMCCAMEL", 1, "FPctrl: SendCmd i01Cliente: Ana Perez", "FPctrl: SendCmd i02C.I./R.I.F. : V123456789", "FPctrl: SendCmd i06Numero: 1",
            "FPctrl: SendCmd !000000015000002000Cafe", "FPctrl: SendCmd  000000032500001000Pan", "FPctrl: SendCmd 3", "FPctrl: SendCmd 101")]
        public void Factura(string clase, int cierre, params string[] esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                // cierre is the value CierreFacturaFinal returns for that class, not a success
                // flag common to all three.
                Assert.Equal(cierre, Facturar(Crear(clase)));
                Contiene(d, esperado);
            }
        }

        /// <summary>
        /// The credit-note line is 1 Cafe at 1.50 with 16%, so OkiDominicana pays 174 cents (1.50 x
        /// 1.16 = 1.74). Quorion opens with F2 12 and closes with F2 13, and BMCCAMEL sends the
        /// line with a leading d and pays with f01.
        /// </summary>
        [Theory]
        [InlineData("Quorion", "00000001", "quorion: SendCommand F2 12;0;3;\"RIF: V123456789\";\"Nombre: Ana Perez\";\"Factura Afectada: 00000007\";\"Fecha factura: 01/12/2026\";\"Serial: \";\"Num. Devolucion: 3\";\"Direccion: \";\"Telefono: \"",
            "quorion: SendCommand F2 3;\"Cafe\";150;1;1", "quorion: SendCommand F2 13")]
        [InlineData("OkiDominicana", "", "vmaxfpi: SendSerialMessage 0a01 0000 \"00\" \"\" \"00000001\" \"0001\" \"3\" \"Ana Perez\" \"V123456789\" \"00000007\"",
            "vmaxfpi: SendSerialMessage 0a02 0000 \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"\" \"Cafe\" \"1000\" \"150\" \"16\"", "vmaxfpi: SendSerialMessage 0a05 0000 \"001\" \"174\" \"\" \"\" \"\"")]
        [InlineData("BMCCAMEL", "", "FPctrl: SendCmd i01Cliente: Ana Perez", "FPctrl: SendCmd i07Serial:  Fact: 00000007", "FPctrl: SendCmd i08Dev: 3",
            "FPctrl: SendCmd d1000000015000001000Cafe", "FPctrl: SendCmd 3", "FPctrl: SendCmd f01000000000000")]
        public void Devolucion(string clase, string ultimaNC, params string[] esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // The arguments carry the affected invoice 00000007, its date and the return
                // number 3, which appear in the Quorion header and in BMCCAMEL's i07 and i08
                // lines.
                Assert.True(imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "00000007", "01/12/2026", "", "3"));
                Assert.True(imp.RenglonesDevolucion("16", 1, 1.50m, "Cafe", "", 0, SinAux));
                Assert.True(imp.CierreDevolucionParcial(0, 0, 0, 0));
                Assert.True(imp.CierreDevolucion(1, "", "", "", "", "00000007", "1", "", "", "1", "0"));
                Contiene(d, esperado);
                // Only Quorion reports a credit-note number afterward; the other two return an
                // empty string, and no class counts the credit note as an invoice.
                Assert.Equal(ultimaNC, imp.UltimaNC());
                Assert.Equal("00000000", imp.UltimaFactura());
            }
        }

        [Theory]
        [InlineData("Quorion", "quorion: SendCommand F3 1;1")]
        [InlineData("OkiDominicana", "vmaxfpi: SendSerialMessage 0805 0000")]
        [InlineData("BMCCAMEL", "FPctrl: SendCmd I0X")]
        public void ReporteX(string clase, string enviado)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(Crear(clase).ReporteX());
                Assert.Contains(enviado, d.Lineas);
            }
        }

        [Theory]
        [InlineData("Quorion", "quorion: SendCommand F3 1", "0001")]
        [InlineData("OkiDominicana", "vmaxfpi: SendSerialMessage 0205 0000", "1")]
        [InlineData("BMCCAMEL", "FPctrl: SendCmd I0Z", "0001")]
        public void ReporteZ(string clase, string enviado, string ultimoZ)
        {
            // Quorion sends F3 1 for Z where the X report sent F3 1;1, and after one Z report
            // UltimoZ has a class-specific width: four digits for Quorion and BMCCAMEL, one for
            // OkiDominicana.
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                Assert.True(imp.ReporteZ());
                Assert.Contains(enviado, d.Lineas);
                Assert.Equal(ultimoZ, imp.UltimoZ());
            }
        }

        /// <summary>
        /// OkiDominicana is absent because opening a non-fiscal document throws on it (see
        /// TrabajoNoSoportado). BMCCAMEL opens with a fixed title line and still sends 810 when the
        /// closing text is empty.
        /// </summary>
        [Theory]
        [InlineData("Quorion", "quorion: SendCommand F1 1", "quorion: SendCommand F1 3;\"Hola mundo\"", "quorion: SendCommand F1 2")]
        [InlineData("BMCCAMEL", "FPctrl: SendCmd 800Documento No Fiscal", "FPctrl: SendCmd 800Hola mundo", "FPctrl: SendCmd 810")]
        public void NoFiscal(string clase, params string[] esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                Assert.True(imp.AbreDocumentoNOFiscal());
                Assert.True(imp.RenglonDocumentoNOFiscal("Hola mundo"));
                Assert.True(imp.CierreDocumentoNOFiscal(""));
                Assert.Equal(esperado, d.Lineas.Where(l => !l.Contains("IPPort")));
            }
        }

        [Theory]
        [InlineData("Quorion", "quorion: SendCommand F2 5;4", "00000000")]
        [InlineData("BMCCAMEL", "FPctrl: SendCmd 7", "00000000")]
        public void Anular(string clase, string enviado, string ultimaFactura)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // Header and line results are not asserted; the test only requires that voiding an
                // open invoice sends the void command and leaves the invoice count at zero.
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                imp.RenglonesFactura("16", 1, 1.50m, "Cafe", "", 0, 0, SinAux);
                Assert.True(imp.AnularFactura());
                Assert.Contains(enviado, d.Lineas);
                Assert.Equal(ultimaFactura, imp.UltimaFactura());
            }
        }

        [Theory]
        [InlineData("Quorion", null)]
        [InlineData("BMCCAMEL", "FPctrl: SendCmd 0")]
        public void Gaveta(string clase, string enviado)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(Crear(clase).AbrirGaveta());
                // A null enviado means an empty sequence: Quorion reports success while logging
                // nothing besides IPPort lines.
                Assert.Equal(enviado == null ? new string[0] : new[] { enviado }, d.Lineas.Where(l => !l.Contains("IPPort")));
            }
        }

        [Theory]
        [InlineData("OkiDominicana", null)]
        [InlineData("BMCCAMEL", "FPctrl: SendCmd e")]
        public void LimpiaBuffer(string clase, string enviado)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(Crear(clase).LimpiaBuffer());
                // There is no IPPort filter here, so OkiDominicana must log no line at all.
                Assert.Equal(enviado == null ? new string[0] : new[] { enviado }, d.Lineas);
            }
        }

        [Theory]
        [InlineData("Quorion", "QMF1000001", "00000000", "0000", "quorion: SendCommand F0")]
        [InlineData("OkiDominicana", "OKI2800001", "", "0", "vmaxfpi: OpenSerialPort 1 9600")]
        [InlineData("BMCCAMEL", "BMC1000001", "", "0000", "FPctrl: UploadReportCmd S1 nombre.txt")]
        public void Consultas(string clase, string serial, string ultimaNC, string ultimoZ, string enviado)
        {
            using (var d = new DiarioDePrueba())
            {
                // The invoice is printed on one instance and queried on a second, fresh one, so
                // the 00000001 read back cannot come from fields of the first instance.
                Facturar(Crear(clase));
                var imp = Crear(clase);
                Assert.True(imp.ProbarConexion());
                Assert.Equal(serial, imp.SerialImpre());
                Assert.Equal("00000001", imp.UltimaFactura());
                Assert.Equal(ultimaNC, imp.UltimaNC());
                Assert.Equal(ultimoZ, imp.UltimoZ());
                // Each class logs a different query step: Quorion sends F0, OkiDominicana opens
                // serial port 1 at 9600, and BMCCAMEL uploads the S1 report to nombre.txt.
                Assert.Contains(enviado, d.Lineas);
            }
        }

        [Theory]
        [InlineData("Quorion", false)]
        [InlineData("OkiDominicana", true)]
        [InlineData("BMCCAMEL", true)]
        public void Reimprimir(string clase, bool resultado)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // Quorion returns false for both reprints and the others return true, yet none of
                // the three sends anything besides IPPort lines.
                Assert.Equal(resultado, imp.ReimprimirFactura("00000001"));
                Assert.Equal(resultado, imp.ReimprimirNotaDeCredito("00000001"));
                Assert.Empty(d.Lineas.Where(l => !l.Contains("IPPort")));
            }
        }

        [Theory]
        [InlineData("Quorion", "quorion: SendCommand U4 000;1;\"Gracias por su compra, vuelva pronto al local\"", "quorion: SendCommand U5 4001;")]
        [InlineData("BMCCAMEL", "FPctrl: SendCmd @Gracias por su compr", "FPctrl: SendCmd @a, vuelva pronto al ", "FPctrl: SendCmd @local")]
        public void ComentarioDeRenglon(string clase, params string[] esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                // The 46-character text shows the split: Quorion sends it whole in one U4 command
                // followed by U5, and BMCCAMEL cuts it into 20-character pieces, each after @ (20,
                // 20 and the last 6, local).
                Assert.True(Crear(clase).RenglonesComentario("Gracias por su compra, vuelva pronto al local"));
                Assert.Equal(esperado, d.Lineas.Where(l => !l.Contains("IPPort")));
            }
        }

        [Fact]
        public void ComentarioFinalDeQuorionNoEnviaNada()
        {
            using (var d = new DiarioDePrueba())
            {
                // Quorion accepts the final comment and returns without logging any command.
                new Quorion().imprimeComentarioFinal("Gracias", "Luis", "1", "1", "1", "1", "", "2");
                Assert.Empty(d.Lineas.Where(l => !l.Contains("IPPort")));
            }
        }

        [Theory]
        [InlineData("OkiDominicana", "anular")]
        [InlineData("OkiDominicana", "gaveta")]
        [InlineData("OkiDominicana", "nofiscal")]
        [InlineData("OkiDominicana", "comentario")]
        [InlineData("OkiDominicana", "comentariofinal")]
        [InlineData("BMCCAMEL", "comentariofinal")]
        [InlineData("Quorion", "limpiar")]
        public void TrabajoNoSoportado(string clase, string trabajo)
        {
            using (new DiarioDePrueba())
            {
                var imp = Crear(clase);
                // Each entry wraps one job in a lambda over the same instance. Only the entry
                // named by trabajo runs, and an unknown name would fail with the indexer's
                // KeyNotFoundException instead of the expected exception.
                var llamadas = new Dictionary<string, Action>
                {
                    { "anular", () => imp.AnularFactura() },
                    { "gaveta", () => imp.AbrirGaveta() },
                    { "nofiscal", () => imp.AbreDocumentoNOFiscal() },
                    { "comentario", () => imp.RenglonesComentario("Gracias") },
                    { "comentariofinal", () => imp.imprimeComentarioFinal("Gracias", "", "", "", "", "", "", "") },
                    { "limpiar", () => imp.LimpiaBuffer() },
                };
                Assert.Throws<NotImplementedException>(llamadas[trabajo]);
            }
        }
    }
}
