/*
 * Drives the fiscal-printer classes of the Impresora assembly, each built by name through Crear,
 * and checks their return values against the commands recorded in a DiarioDePrueba journal. Every
 * test opens the journal in a using block and, where it needs device values, saves them with
 * Dispositivo.Guardar before Crear. It then runs one job and reads the sent commands back through
 * Enviados, which strips each journal line down to its SendCmd payload. Tests that loop over Ve,
 * sometimes with Dom appended, open a fresh journal for each class, so each class's commands are
 * checked on their own. Renglon builds the expected item line, whose layout differs only for Dom.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Stubs;
using Xunit;
using Imp = global::Impresora.Impresora;

namespace PuntoDeVenta.Tests.TfhkaNetDrivers
{
    /// <summary>
    /// Jobs of the drivers over TfhkaNet (TFHKA_PP9PLUS_2211, TFHKA_SRP_2204, TFHKA_SRP_2208) and of
    /// TFHKA350StarDom over TFHKADIR, called as the example calls them, checked against what the
    /// stand-ins' journal shows the printer was sent.
    /// </summary>
    public class TfhkaNetTests
    {
        /// <summary>
        /// Class names as Crear takes them. Crear prefixes "Impresora.", so Pp9 resolves to the
        /// type Impresora.TFHKA_PP9PLUS_2211.
        /// </summary>
        private const string Pp9 = "TFHKA_PP9PLUS_2211", Srp2204 = "TFHKA_SRP_2204", Srp2208 = "TFHKA_SRP_2208", Dom = "TFHKA350StarDom";
        /// <summary>
        /// The three classes that every loop and most theories share. Dom is concatenated on only
        /// in the tests that also cover it.
        /// </summary>
        private static readonly string[] Ve = { Pp9, Srp2204, Srp2208 };
        /// <summary>
        /// Empty auxiliary map shared by every call that needs no TASA or FLAG entries. Tests that
        /// need entries build their own dictionary, so this one is never filled.
        /// </summary>
        private static readonly Dictionary<string, string> SinAux = new Dictionary<string, string>();

        /// <summary>
        /// Creates the printer with its parameterless constructor and loads its configuration
        /// before returning. Because of this, any Dispositivo value a test saves must already be
        /// stored when Crear runs.
        /// </summary>
        private static Imp Crear(string clase)
        {
            // Type.GetType returns null for a name not found in the assembly, and
            // Activator.CreateInstance then throws ArgumentNullException. A found type not derived
            // from Imp fails at the cast.
            var imp = (Imp)Activator.CreateInstance(typeof(Imp).Assembly.GetType("Impresora." + clase));
            imp.cargarConfiguracionImpresora();
            return imp;
        }

        /// <summary>The commands the printer was sent, in order.</summary>
        private static List<string> Enviados(DiarioDePrueba d)
        {
            // Keeps only lines containing the marker, and keeps the text after its first
            // occurrence. For example, "...: SendCmd i01Hola" yields "i01Hola". Journal lines
            // without the marker are dropped and do not show up as commands.
            const string marca = ": SendCmd ";
            return d.Lineas.Where(l => l.Contains(marca)).Select(l => l.Substring(l.IndexOf(marca) + marca.Length)).ToList();
        }

        /// <summary>Both header overloads: each of these classes prints its header in one of them
        /// (the Dominican model in the one with type and NCF) and returns true from the other.</summary>
        private static void Encabezado(Imp imp, string direccion)
        {
            Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", direccion, "", "1"));
            Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", direccion, "", "1", "1", "B0100000001", ""));
        }

        private static string Renglon(string clase, string tasa, string precio, string cantidad, string descripcion)
        {
            // For example, Renglon(Pp9, "!", "0000000150", "00002000", "Cafe") gives
            // "!000000015000002000" followed by "Cafe" padded to 36 characters. For Dom, the
            // quantity becomes "000002000||" before the description.
            return tasa + precio + (clase == Dom ? "0" + cantidad + "||" : cantidad) + descripcion.PadRight(36);
        }

        [Theory]
        [InlineData(Pp9, "i01Cliente: Ana Perez", "i02C.I./R.I.F. : V123456789", "00000001")]
        [InlineData(Srp2204, "iS*Ana Perez", "i02C.I./R.I.F. : V123456789", "1")]
        [InlineData(Srp2208, "iS*Ana Perez", "iR*V123456789", "00000001")]
        [InlineData(Dom, "iS0Ana Perez", "iR0V123456789", "00000001")]
        public void Factura(string clase, string cliente, string rif, string ultima)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Crear(clase);
                Encabezado(imp, "");
                // A price of 1.5 goes out as the 10-digit, two-decimal "0000000150", and a
                // quantity of 2 as the 8-digit, three-decimal "00002000". The test checks both
                // through Renglon below.
                Assert.True(imp.RenglonesFactura("!", 2, 1.5m, "Cafe", "", 0, 0, SinAux));
                Assert.True(imp.RenglonesFactura(" ", 1, 3.25m, "Pan", "", 0, 0, SinAux));
                Assert.True(imp.CierreFacturaParcial(0, 0, 0, 0));
                // The payment of 6.73 under key "02" becomes "2" + "02" + "000000000673". That is
                // the command "202000000000673" asserted below.
                Assert.Equal(1, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", 6.73m, new Dictionary<string, decimal> { { "02", 6.73m } }));

                List<string> cmds = Enviados(d);
                Assert.Contains(cliente, cmds);
                Assert.Contains(rif, cmds);
                Assert.Contains(Renglon(clase, "!", "0000000150", "00002000", "Cafe"), cmds);
                Assert.Contains(Renglon(clase, " ", "0000000325", "00001000", "Pan"), cmds);
                Assert.Contains("202000000000673", cmds);
                Assert.Equal("199", cmds.Last());
                // Srp2204 returns the counter unpadded ("1"), while the other classes pad it to
                // eight digits.
                Assert.Equal(ultima, imp.UltimaFactura());
            }
        }

        [Theory]
        [InlineData(Pp9, "iS*Ana Perez", "iF*A0000001", "d1", "00000001")]
        [InlineData(Srp2204, "iS*Ana Perez", "iF*A0000001", "d1", "1")]
        [InlineData(Srp2208, "iS*Ana Perez", "iF*A0000001", "d1", "00000001")]
        // TFHKA350StarDom sends credit-note lines as sale lines, and the TFHKADIR stand-in keeps no
        // credit-note counter for them.
        [InlineData(Dom, "iS0Ana Perez", "iF0B0100000001", "!", null)]
        public void Devolucion(string clase, string cliente, string afectada, string tasa, string ultimaNC)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Crear(clase);
                // Both overloads are called, as Encabezado does for invoices. Whichever overload
                // does not print for a class must still return true.
                Assert.True(imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "A0000001", "15/12/2026 10:00", "Z1F1000001", "1"));
                Assert.True(imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "A0000001", "15/12/2026 10:00", "Z1F1000001", "1", "3", "B0400000001", "B0100000001", "", "A0000001"));
                // Dom is given the sale rate "!" because it sends credit-note lines as sale lines.
                // The other classes get "16", which TasaDeDevolucion shows maps to "d1".
                Assert.True(imp.RenglonesDevolucion(clase == Dom ? "!" : "16", 1, 1.5m, "Cafe", "", 0, SinAux));
                Assert.True(imp.CierreDevolucionParcial(0, 0, 0, 0));
                Assert.True(imp.CierreDevolucion(1, "", "", "", "", "A0000001", "1", "", "", "1", "0"));

                List<string> cmds = Enviados(d);
                Assert.Contains(cliente, cmds);
                Assert.Contains(afectada, cmds);
                Assert.Contains(Renglon(clase, tasa, "0000000150", "00001000", "Cafe"), cmds);
                Assert.Equal("199", cmds.Last());
                // A null expectation is used for Dom and skips the counter check.
                if (ultimaNC != null)
                    Assert.Equal(ultimaNC, imp.UltimaNC());
            }
        }

        [Theory]
        [InlineData(Pp9, "I0Z", "00000001")]
        [InlineData(Srp2204, "I0Z", "1")]
        [InlineData(Srp2208, "I0Z", "00000001")]
        [InlineData(Dom, "I0Z0", null)]
        public void ReporteZ(string clase, string comando, string ultimoZ)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Crear(clase);
                Assert.True(imp.ReporteZ());
                // Comparing against a one-element array also requires that nothing else was sent.
                // Dom appends "0" to the Z command.
                Assert.Equal(new[] { comando }, Enviados(d));
                if (ultimoZ != null)
                    Assert.Equal(ultimoZ, imp.UltimoZ());
            }
        }

        /// <summary>
        /// Each key is the expected commands joined by '|'. The empty key stands for the drawer,
        /// which sends nothing. The non-fiscal job uses &amp; rather than &amp;&amp; so that all
        /// three calls run and are journaled even if one returns false.
        /// </summary>
        private static readonly Dictionary<string, Func<Imp, bool>> Trabajos = new Dictionary<string, Func<Imp, bool>>
        {
            { "I0X", imp => imp.ReporteX() },
            { "800Documento No Fiscal|800hola|810fin", imp => imp.AbreDocumentoNOFiscal() & imp.RenglonDocumentoNOFiscal("hola") & imp.CierreDocumentoNOFiscal("fin") },
            { "7", imp => imp.AnularFactura() },
            { "e", imp => imp.LimpiaBuffer() },
            { "", imp => imp.AbrirGaveta() },
            { "@Gracias", imp => imp.RenglonesComentario("Gracias") },
        };

        public static IEnumerable<object[]> Sencillos()
        {
            // Four classes times six jobs gives 24 theory cases, each pairing a class name with a
            // Trabajos key.
            return Ve.Concat(new[] { Dom }).SelectMany(c => Trabajos.Keys.Select(k => new object[] { c, k }));
        }

        /// <summary>X report, non-fiscal document, cancel, clear buffer, drawer (no command) and a
        /// comment line: the result and the commands, keyed by the commands expected.</summary>
        [Theory]
        [MemberData(nameof(Sencillos))]
        public void TrabajoSencillo(string clase, string comandos)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Crear(clase);
                Assert.True(Trabajos[comandos](imp));
                // RemoveEmptyEntries turns the empty key into an empty array, so the drawer job
                // passes only if no command at all reaches the journal.
                Assert.Equal(comandos.Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries), Enviados(d));
            }
        }

        [Theory]
        [InlineData(Pp9, "tfhkanet", "00000041", "00000007", "00000012", "Z1F2000123")]
        [InlineData(Srp2204, "tfhkanet", "41", "7", "12", "Z1F2000123")]
        [InlineData(Srp2208, "tfhkanet", "00000041", "00000007", "00000012", "Z1F2000123")]
        [InlineData(Dom, "tfhka", "00000041", "00000007", "0012", "Z00123")]
        public void Consultas(string clase, string dispositivo, string factura, string nc, string z, string serial)
        {
            using (new DiarioDePrueba())
            {
                // Dom reads its counters under the "tfhka" prefix and the others under "tfhkanet".
                // With the same stored numbers, formats differ: 41 comes back as "41" for Srp2204
                // and "00000041" elsewhere, and Z 12 as "0012" for Dom. Serial 2000123 comes back
                // as "Z1F2000123", or "Z00123" for Dom.
                Dispositivo.Guardar(dispositivo + ".factura", 41);
                Dispositivo.Guardar(dispositivo + ".nc", 7);
                Dispositivo.Guardar(dispositivo + ".z", 12);
                Dispositivo.Guardar(dispositivo + ".serial", 2000123);
                Imp imp = Crear(clase);
                Assert.True(imp.ProbarConexion());
                Assert.Equal(serial, imp.SerialImpre());
                Assert.Equal(factura, imp.UltimaFactura());
                Assert.Equal(nc, imp.UltimaNC());
                Assert.Equal(z, imp.UltimoZ());
            }
        }

        [Theory]
        [InlineData(Pp9)]
        [InlineData(Srp2204)]
        [InlineData(Srp2208)]
        [InlineData(Dom)]
        public void Reimprimir(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                // Last invoice 5 and last credit note 2 are stored so that both requested numbers
                // lie within range. Each reprint sends its number twice. For example, A0000003
                // gives "RF" + "0000003" + "0000003".
                Dispositivo.Guardar((clase == Dom ? "tfhka" : "tfhkanet") + ".factura", 5);
                Dispositivo.Guardar((clase == Dom ? "tfhka" : "tfhkanet") + ".nc", 2);
                Imp imp = Crear(clase);
                Assert.True(imp.ReimprimirFactura("A0000003"));
                Assert.True(imp.ReimprimirNotaDeCredito("A0000002"));
                Assert.Equal(new[] { "RF00000030000003", "RC00000020000002" }, Enviados(d));
            }
        }

        /// <summary>A refused command (a reprint past the last invoice) answers false, and the
        /// status then read decodes to its error; a healthy status passes.</summary>
        [Theory]
        [InlineData(Pp9)]
        [InlineData(Srp2204)]
        [InlineData(Srp2208)]
        public void ErrorDelEstatus(string clase)
        {
            using (new DiarioDePrueba())
            {
                Imp imp = Crear(clase);
                // The status is checked before the reprint, so the later throw can only come from
                // the refused command.
                Assert.True(imp.ErrorEstatus());
                Assert.False(imp.ReimprimirFactura("A0000009"));
                var ex = Assert.Throws<global::Impresora.ErrorStatusException>(() => imp.ErrorEstatus());
                Assert.Equal("Comando Invalido / Valor Invalido", ex.Message);
            }
        }

        /// <summary>A header that fails (a "custom" address whose root is not custom) is reported
        /// with the printer status decoded from ReadFpStatus.</summary>
        [Theory]
        [InlineData(Pp9)]
        [InlineData(Srp2204)]
        [InlineData(Srp2208)]
        public void EncabezadoFallidoDaElEstatus(string clase)
        {
            using (new DiarioDePrueba())
            {
                Imp imp = Crear(clase);
                // Assert.Throws<Exception> matches the exact type Exception, not a subclass. This
                // distinguishes this failure from the ErrorStatusException above.
                var ex = Assert.Throws<Exception>(() => Encabezado(imp, "<otro><custom></custom></otro>"));
                Assert.Equal("Estado: 04.  En Modo Fiscal y en Espera.  Error: 00.   No hay Error", ex.Message);
            }
        }

        [Theory]
        [InlineData(Pp9)]
        [InlineData(Srp2204)]
        [InlineData(Srp2208)]
        [InlineData(Dom)]
        public void EncabezadoPersonalizado(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                // The two linea entries of the I101 block are sent as consecutive numbered lines,
                // "i01" and "i02".
                Encabezado(Crear(clase), "<custom><I101><linea>Hola</linea><linea>Chao</linea></I101></custom>");
                Assert.Contains("i01Hola", Enviados(d));
                Assert.Contains("i02Chao", Enviados(d));
            }
        }

        [Fact]
        public void ComentarioFinalDelSrp2208()
        {
            using (var d = new DiarioDePrueba())
            {
                // Only the first, non-empty argument produces a command. It is cut to 40
                // characters: "Gracias por su compra, vuelva pronto, Ca" is exactly 40, prefixed
                // by "i01".
                Crear(Srp2208).imprimeComentarioFinal("Gracias por su compra, vuelva pronto, Caracas", "", "", "", "", "", "", "");
                Assert.Equal(new[] { "i01Gracias por su compra, vuelva pronto, Ca" }, Enviados(d));
            }
        }

        /// <summary>
        /// Srp2208 is absent from the comentarioFinal rows because it prints the comment in
        /// ComentarioFinalDelSrp2208. Dom is absent from the modo rows.
        /// </summary>
        [Theory]
        [InlineData(Pp9, "comentarioFinal")]
        [InlineData(Srp2204, "comentarioFinal")]
        [InlineData(Dom, "comentarioFinal")]
        [InlineData(Pp9, "mensajeError")]
        [InlineData(Srp2204, "mensajeError")]
        [InlineData(Srp2208, "mensajeError")]
        [InlineData(Dom, "mensajeError")]
        [InlineData(Pp9, "modo")]
        [InlineData(Srp2204, "modo")]
        [InlineData(Srp2208, "modo")]
        public void NoSoportado(string clase, string miembro)
        {
            using (new DiarioDePrueba())
            {
                Imp imp = Crear(clase);
                // The cast on the middle branch gives the nested conditional the type Action.
                // Without it, two lambdas would leave the conditional expression with no type.
                Action llamada = miembro == "comentarioFinal" ? () => imp.imprimeComentarioFinal("x", "", "", "", "", "", "", "")
                    : miembro == "mensajeError" ? (Action)(() => imp.MensajeError()) : () => imp.ModoImpre();
                Assert.Throws<NotImplementedException>(llamada);
            }
        }

        /// <summary>System flag 21 sets the digits of price, quantity and payment; amounts are
        /// truncated to them.</summary>
        [Theory]
        [InlineData(0, "0000000150", "00002000", "000000000673")]
        [InlineData(1, "0000001500", "00002000", "000000000673")]
        [InlineData(2, "0000015000", "00002000", "000000000673")]
        [InlineData(11, "000000000015", "00002000", "000000000673")]
        [InlineData(12, "000000000001", "00002000", "000000000673")]
        [InlineData(30, "0000000000000150", "00000000000002000", "00000000000000673")]
        public void AnchosDeMontos(int flag, string precio, string cantidad, string pago)
        {
            // The flag is saved inside the loop because each iteration opens a new journal, and
            // each printer is created after the flag is saved.
            foreach (string clase in Ve)
                using (var d = new DiarioDePrueba())
                {
                    // For example, flag 12 turns price 1.5 into "000000000001", truncated rather
                    // than rounded. Flag 11 gives "000000000015", and flag 30 widens price,
                    // quantity and payment to 16, 17 and 17 digits.
                    Dispositivo.Guardar("tfhkanet.flag21", flag);
                    Imp imp = Crear(clase);
                    Assert.True(imp.RenglonesFactura("!", 2, 1.5m, "Cafe", "", 0, 0, SinAux));
                    // The close's return value is not asserted. Only its first command, the
                    // payment, is compared, as the second element of Take(2).
                    imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "0", 6.73m, new Dictionary<string, decimal> { { "02", 6.73m } });
                    Assert.Equal(new[] { "!" + precio + cantidad + "Cafe".PadRight(36), "202" + pago }, Enviados(d).Take(2));
                }
        }

        [Theory]
        [InlineData("!", null, "!")]
        [InlineData("\"", null, "\"")]
        [InlineData("#", null, "#")]
        [InlineData("16", null, " ")]
        [InlineData("16", "#", "#")]
        public void TasaDeVenta(string tasa, string tasaAux, string prefijo)
        {
            // Without TASA, "16" goes out as the exempt " " prefix. A TASA entry overrides the
            // rate argument, as the last row shows, where "16" with TASA "#" sends "#".
            var aux = tasaAux == null ? SinAux : new Dictionary<string, string> { { "TASA", tasaAux } };
            foreach (string clase in Ve.Concat(new[] { Dom }))
                using (var d = new DiarioDePrueba())
                {
                    Assert.True(Crear(clase).RenglonesFactura(tasa, 1, 1, "Pan", "", 0, 0, aux));
                    // A price of 1 with two decimals is "0000000100", so the prefix check covers
                    // the rate character and the price together.
                    Assert.StartsWith(prefijo + "0000000100", Enviados(d).Single());
                }
        }

        [Theory]
        [InlineData("16", "d1")]
        [InlineData("12", "d1")]
        [InlineData("8", "d2")]
        [InlineData("22", "d3")]
        [InlineData("0", "d0")]
        [InlineData("d3", "d3")]
        [InlineData("X", "d0")]
        public void TasaDeDevolucion(string tasa, string prefijo)
        {
            // Rows map 16 and 12 to d1, 8 to d2, and 22 to d3. An already-coded "d3" passes
            // unchanged, and 0 or an unknown "X" falls to d0.
            foreach (string clase in Ve)
                using (var d = new DiarioDePrueba())
                {
                    Assert.True(Crear(clase).RenglonesDevolucion(tasa, 1, 1, "Pan", "", 0, SinAux));
                    Assert.StartsWith(prefijo + "0000000100", Enviados(d).Single());
                }
        }

        // Auxiliary commands without TASA: the line goes out exempt, not under the text of the
        // command sent before it.
        [Fact]
        public void AuxiliaresSinTasaVanExentos()
        {
            // An auxiliary map with a FLAG1 entry but no TASA makes "16" go out exempt: " 0..."
            // for the sale and "d00..." for the credit note.
            var aux = new Dictionary<string, string> { { "FLAG1", "2" } };
            foreach (string clase in Ve)
                using (var d = new DiarioDePrueba())
                {
                    var imp = Crear(clase);
                    imp.RenglonesFactura("16", 1, 1, "Pan", "", 0, 0, aux);
                    imp.RenglonesDevolucion("16", 1, 1, "Pan", "", 0, aux);
                    Assert.StartsWith(" 0", Enviados(d)[0]);
                    Assert.StartsWith("d00", Enviados(d)[1]);
                }
        }

        /// <summary>A credit note from a custom block: the first line is the client and the third the
        /// RIF, in each overload that prints it.</summary>
        [Fact]
        public void NotaDeCreditoPersonalizada()
        {
            // The I100 block's first line is the client, its second goes out as a numbered "i01"
            // line, and its third is the RIF.
            const string custom = "<custom><I100><linea>Ana</linea><linea>Caracas</linea><linea>V1</linea></I100></custom>";
            foreach (string clase in Ve)
                using (var d = new DiarioDePrueba())
                {
                    Imp imp = Crear(clase);
                    imp.EncabezadoDevolucion("", "", custom, "", "", "", "", "");
                    if (clase == Srp2208)
                        imp.EncabezadoDevolucion("", "", custom, "", "", "", "");
                    // Distinct lets Srp2208's second, seven-argument overload send the same three
                    // commands again without changing the expected list.
                    Assert.Equal(new[] { "iS*Ana", "i01Caracas", "iR*V1" }, Enviados(d).Distinct());
                }
        }

        [Fact]
        public void DescuentoDeRenglon()
        {
            foreach (string clase in Ve.Concat(new[] { Dom }))
                using (var d = new DiarioDePrueba())
                {
                    Assert.True(Crear(clase).RenglonesFactura("!", 1, 10, "Pan", "", 5.5m, 0, SinAux));
                    // A 5.5 line discount goes out as "p-0550": four digits with two decimals,
                    // sent after the item line.
                    Assert.Equal("p-0550", Enviados(d).Last());
                }
            using (var d = new DiarioDePrueba())
            {
                // TFHKA350StarDom sends a negative line discount as a surcharge.
                Crear(Dom).RenglonesFactura("!", 1, 10, "Pan", "", -2.25m, 0, SinAux);
                Assert.Equal("p+0225", Enviados(d).Last());
            }
        }

        /// <summary>
        /// Descuento minus recargo gives the sign and size. For example, 10 − 4 = 6 gives "p-0600"
        /// and 3 − 10 = −7 gives "p+0700". Equal values still send "p-0000", and only both being
        /// zero leaves just "w".
        /// </summary>
        [Theory]
        [InlineData(10, 4, "3|p-0600|w")]
        [InlineData(3, 10, "3|p+0700|w")]
        [InlineData(5, 5, "3|p-0000|w")]
        [InlineData(0, 0, "w")]
        public void DescuentoYRecargoGlobal(int descuento, int recargo, string comandos)
        {
            foreach (string clase in Ve.Concat(new[] { Dom }))
                using (var d = new DiarioDePrueba())
                {
                    Crear(clase).CierreFacturaParcial(descuento, recargo, 0, 0);
                    Assert.Equal(comandos.Split('|'), Enviados(d));
                }
        }

        /// <summary>Rates kept by the printer (S3) against the system's; the IGTF rate compared
        /// depends on system flag 50 and the model.</summary>
        [Theory]
        [InlineData(Pp9, 0, "16", "")]
        [InlineData(Pp9, 0, "12", "La tasa General de la impresora no coincide con el valor configurado en el sistema.")]
        [InlineData(Pp9, 0, "16|0", "")]
        [InlineData(Pp9, 1, "16|3", "")]
        [InlineData(Srp2204, 0, "16|3", "")]
        [InlineData(Srp2204, 0, "16|0", "IGTF para pago en moneda internacional de la impresora no coincide con el valor configurado en el sistema.")]
        [InlineData(Srp2208, 0, "16|0.01", "")]
        [InlineData(Srp2208, 1, "16|3", "")]
        public void ValidarTasas(string clase, int flag50, string tasas, string respuesta)
        {
            using (new DiarioDePrueba())
            {
                Dispositivo.Guardar("tfhkanet.flag50", flag50);
                string[] t = tasas.Split('|');
                // G comes from the row, while R and A are fixed at 8 and 22. II is added only when
                // the row has a second value.
                var sistema = new Dictionary<string, decimal> { { "G", decimal.Parse(t[0]) }, { "R", 8 }, { "A", 22 } };
                if (t.Length > 1)
                    sistema.Add("II", decimal.Parse(t[1], System.Globalization.CultureInfo.InvariantCulture));
                Assert.Equal(respuesta, Crear(clase).validarTasas(sistema));
            }
        }

        /// <summary>The IGTF close pays off the rest ("101") only while the printer reports an
        /// amount payable, which the IGTF (3% of the foreign-currency payment that goes to the sale)
        /// adds to; foreign-currency payments above the IGTF base go apart as "220".</summary>
        [Theory]
        [InlineData(Pp9, "10", true)]
        [InlineData(Pp9, "10.30", false)]
        [InlineData(Srp2208, "10", true)]
        [InlineData(Srp2208, "10.30", false)]
        public void CierreConIgtf(string clase, string monto, bool pagaResto)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Crear(clase);
                imp.RenglonesFactura(" ", 1, 10, "Pan", "", 0, 0, SinAux);
                decimal divisas = decimal.Parse(monto, System.Globalization.CultureInfo.InvariantCulture);
                // A payment of 10 sends "220000000001000". With 10.30, the 0.30 above the base of
                // 10 goes as a second line, "220000000000030", and "101" is not sent.
                Assert.Equal(1, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "0", divisas, new Dictionary<string, decimal> { { "20", divisas } }, 10));
                List<string> cmds = Enviados(d);
                Assert.Equal(pagaResto, cmds.Contains("101"));
                if (!pagaResto)
                    Assert.Equal(new[] { "220000000001000", "220000000000030" }, cmds.Where(c => c.StartsWith("220")));
                Assert.Equal("199", cmds.Last());
                // The invoice counter still reads "00000001" after an IGTF close, for both Pp9 and
                // Srp2208.
                Assert.Equal("00000001", imp.UltimaFactura());
            }
        }
    }
}
