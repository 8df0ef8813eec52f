/*
 * Runs each printer job of the four Mivolix pnpdll models end to end, as the host calls them, then
 * checks the commands left in the test journal and the counters the drivers answer afterwards.
 * Modelos feeds the model types to the theories, and Nueva builds a driver and loads its
 * configuration. Enviado and Comandos read the journal, and PnpdllReglasTests reuses all of these
 * helpers. Each test opens the journal before building the driver: the constructor opens the port,
 * and Comandos needs that PFabrepuerto line to find where the jobs begin. The last test checks
 * that BEMA21004000 answers failure to every job and writes nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Impresora;
using Xunit;

namespace PuntoDeVenta.Tests.Pnpdll
{
    /// <summary>The printer jobs of the pnpdll drivers, called as the example calls them.</summary>
    public class PnpdllTrabajosTests
    {
        /// <summary>
        /// The four Mivolix driver types, one per row, shared with PnpdllReglasTests through
        /// MemberData.
        /// </summary>
        public static IEnumerable<object[]> Modelos()
        {
            yield return new object[] { typeof(MivolixPF220) };
            yield return new object[] { typeof(MivolixPF220_2209) };
            yield return new object[] { typeof(MivolixPF300) };
            yield return new object[] { typeof(MivolixPF300_2204) };
        }

        /// <summary>Builds the driver as the host does: constructor, then its configuration.</summary>
        internal static Impresora.Impresora Nueva(Type tipo, string puerto = null)
        {
            // When a port is given, Activator picks the constructor that takes it; otherwise it
            // uses the parameterless one.
            var imp = (Impresora.Impresora)(puerto == null ? Activator.CreateInstance(tipo) : Activator.CreateInstance(tipo, puerto));
            imp.cargarConfiguracionImpresora();
            return imp;
        }

        /// <summary>
        /// Assert.Contains on the journal needs one line equal to the prefixed command in full,
        /// device answer included, not just a line that contains it.
        /// </summary>
        internal static void Enviado(DiarioDePrueba d, string comando)
        {
            Assert.Contains("pnpdll: " + comando, d.Lineas);
        }

        /// <summary>Journal lines after the port was opened by the constructor.</summary>
        internal static string[] Comandos(DiarioDePrueba d)
        {
            // Drops every line up to and including the first one that mentions PFabrepuerto; if
            // the driver never opens a port, the result is empty.
            return d.Lineas.SkipWhile(l => !l.Contains("PFabrepuerto")).Skip(1).ToArray();
        }

        /// <summary>
        /// 2 x 1.50 at 16% is 3.48 and 3.25 at 0% is 3.25, so 6.73 is the exact total. Paid in full
        /// with code 02, the change line reads Cambio: 0, and the invoice counter moves to
        /// 00000001.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos))]
        public void FacturaConClienteRenglonesYCierre(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
                Assert.True(imp.RenglonesFactura("16", 2, 1.50m, "Cafe", "", 0, 0, new Dictionary<string, string>()));
                Assert.True(imp.RenglonesFactura("0", 1, 3.25m, "Pan", "", 0, 0, new Dictionary<string, string>()));
                Assert.True(imp.CierreFacturaParcial(0, 0, 0, 0));
                Assert.Equal(1, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", 6.73m,
                    new Dictionary<string, decimal> { { "02", 6.73m } }));
                Enviado(d, "PFabrefiscal(\"Ana Perez\", \"V123456789\") = OK");
                Enviado(d, "PFrenglon(\"Cafe\", \"2.000\", \"1.50\", \"1600\") = OK");
                Enviado(d, "PFrenglon(\"Pan\", \"1.000\", \"3.25\", \"0000\") = OK");
                Enviado(d, "PFTfiscal(\"Cambio: 0\") = OK");
                Assert.Equal("pnpdll: PFtotal() = OK (factura 00000001 cerrada, pago total 6.73)", d.Lineas.Last());
                Assert.Equal("00000001", imp.UltimaFactura());
            }
        }

        /// <summary>
        /// FacturaConDevueltos nets 2.5 - 1.5 = 1 x 3.00 at 16% (3.48) and 2 - 1 = 1 x 4.00 at 8%
        /// (4.32), a total of 7.80. The sold lines go through pnpdll, and the returned ones through
        /// ImpresoraFiscalSS with positive quantities.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos))]
        public void RenglonesDevueltosDentroDeLaFactura(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.Equal(1, FacturaConDevueltos.Correr(imp, "1"));
                Enviado(d, "PFrenglon(\"Jugo\", \"2.500\", \"3.00\", \"1600\") = OK");
                Enviado(d, "PFrenglon(\"Galleta\", \"2.000\", \"4.00\", \"0800\") = OK");
                Assert.Contains("ImpresoraFiscalSS: Item_Fiscal m|Jugo|1600|1.500|3.00 = Item_Fiscal,1,200", d.Lineas);
                Assert.Contains("ImpresoraFiscalSS: Item_Fiscal m|Galleta|0800|1.000|4.00 = Item_Fiscal,2,200", d.Lineas);
                Assert.Equal("pnpdll: PFtotal() = OK (factura 00000001 cerrada, pago total 7.80)", d.Lineas.Last());
            }
        }

        /// <summary>
        /// The credit note header sends the affected invoice and the serial PNP0000001, plus the
        /// host's date and time shortened to a two-digit year and to hours and minutes. The
        /// affected invoice is printed again as a PFTfiscal line, and 1.50 at 16% closes at 1.74.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos))]
        public void NotaDeCreditoContraLaFacturaAfectada(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "00000007", "15/12/2026 10:30 a. m.", "PNP0000001", "1"));
                Assert.True(imp.RenglonesDevolucion("16", 1, 1.50m, "Cafe", "", 0, new Dictionary<string, string>()));
                Assert.True(imp.CierreDevolucionParcial(0, 0, 0, 0));
                Assert.True(imp.CierreDevolucion(1, "", "", "", "", "00000007", "1", "", "", "1", "0"));
                Enviado(d, "PFDevolucion(\"Ana Perez\", \"V123456789\", \"00000007\", \"PNP0000001\", \"15/12/26\", \"10:30\") = OK");
                Enviado(d, "PFrenglon(\"Cafe\", \"1.000\", \"1.50\", \"1600\") = OK");
                Enviado(d, "PFTfiscal(\"00000007\") = OK");
                Assert.Equal("pnpdll: PFtotal() = OK (nota de credito 00000001 cerrada, pago total 1.74)", d.Lineas.Last());
                Assert.Equal("00000001", imp.UltimaNC());
            }
        }

        /// <summary>
        /// Each report sends exactly one command. The Z answer carries the counter that UltimoZ
        /// then returns as four digits.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos))]
        public void ReportesXyZ(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.ReporteX());
                Assert.True(imp.ReporteZ());
                Assert.Equal(new[] { "pnpdll: PFrepx() = OK", "pnpdll: PFrepz() = OK (Z 0001)" }, Comandos(d));
                Assert.Equal("0001", imp.UltimoZ());
            }
        }

        /// <summary>
        /// Open, line and close map one to one onto PFAbreNF, PFLineaNF and PFCierraNF, with no
        /// other command between them.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos))]
        public void DocumentoNoFiscal(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.AbreDocumentoNOFiscal());
                Assert.True(imp.RenglonDocumentoNOFiscal("Hola mundo"));
                Assert.True(imp.CierreDocumentoNOFiscal(""));
                Assert.Equal(new[] { "pnpdll: PFAbreNF() = OK", "pnpdll: PFLineaNF(\"Hola mundo\") = OK",
                    "pnpdll: PFCierraNF() = OK (documento no fiscal 00000001 cerrado)" }, Comandos(d));
            }
        }

        /// <summary>
        /// PFCancelaDoc drops the open invoice. A new header is then accepted, and the invoice
        /// counter has not moved.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos))]
        public void AnulaLaFacturaAbierta(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                imp.RenglonesFactura("16", 1, 1.50m, "Cafe", "", 0, 0, new Dictionary<string, string>());
                Assert.True(imp.AnularFactura());
                Enviado(d, "PFCancelaDoc(\"C\", \"0\") = OK (documento anulado)");
                Assert.True(imp.EncabezadoFactura("Luis", "V1", "", "", "2"));
                Assert.Equal("00000000", imp.UltimaFactura());
            }
        }

        /// <summary>
        /// Every model answers true, but only PF220 sends PFGaveta; the other three send no command
        /// at all.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), true)]
        [InlineData(typeof(MivolixPF220_2209), false)]
        [InlineData(typeof(MivolixPF300), false)]
        [InlineData(typeof(MivolixPF300_2204), false)]
        public void AbreLaGaveta(Type tipo, bool enviaComando)
        {
            using (var d = new DiarioDePrueba())
            {
                Assert.True(Nueva(tipo).AbrirGaveta());
                Assert.Equal(enviaComando ? new[] { "pnpdll: PFGaveta() = OK" } : new string[0], Comandos(d));
            }
        }

        /// <summary>
        /// Stubs.Dispositivo.Guardar presets the device's counters before the driver exists. The
        /// driver reads them back padded: invoices and credit notes to 8 digits (41 as 00000041), Z
        /// to 4 (12 as 0012).
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos))]
        public void ConsultasLeenLosContadoresDelDispositivo(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                Stubs.Dispositivo.Guardar("pnpdll.factura", 41);
                Stubs.Dispositivo.Guardar("pnpdll.notacredito", 7);
                Stubs.Dispositivo.Guardar("pnpdll.z", 12);
                var imp = Nueva(tipo);
                Assert.True(imp.ProbarConexion());
                Assert.Equal("PNP0000001", imp.SerialImpre());
                Assert.Equal("00000041", imp.UltimaFactura());
                Assert.Equal("00000007", imp.UltimaNC());
                Assert.Equal("0012", imp.UltimoZ());
                Enviado(d, "PFestatus(\"T\") = OK");
                Enviado(d, "PFSerial() = OK");
            }
        }

        /// <summary>
        /// Reprinting an invoice or credit note by number answers true and ReimprimeFactura answers
        /// false, and none of them sends a command.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos))]
        public void ReimprimirNoEnviaNada(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.True(imp.ReimprimirFactura("00000001"));
                Assert.True(imp.ReimprimirNotaDeCredito("00000001"));
                Assert.False(imp.ReimprimeFactura());
                Assert.Empty(Comandos(d));
            }
        }

        /// <summary>
        /// A 200-character comment goes out in fixed pieces, and the number of pieces is the
        /// model's maximum divided by the piece size. PF220 models send 4 pieces of 20 as
        /// Texto_Fiscal through ImpresoraFiscalSS; PF220_2209 sends 4 pieces of 20 and PF300 models
        /// 3 pieces of 50, all as PFTfiscal.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), "ImpresoraFiscalSS: Texto_Fiscal ", 20, 80)]
        [InlineData(typeof(MivolixPF220_2209), "pnpdll: PFTfiscal(\"", 20, 80)]
        [InlineData(typeof(MivolixPF300), "pnpdll: PFTfiscal(\"", 50, 150)]
        [InlineData(typeof(MivolixPF300_2204), "pnpdll: PFTfiscal(\"", 50, 150)]
        public void ComentarioDeRenglonEnTrozos(Type tipo, string comando, int trozo, int maximo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                // The letters a to z repeat through the string, so each expected piece is simply
                // the substring at its offset.
                string texto = string.Concat(Enumerable.Range(0, 200).Select(i => (char)('a' + i % 26)));
                Assert.True(imp.RenglonesComentario(texto));
                string[] enviados = d.Lineas.Where(l => l.StartsWith(comando)).ToArray();
                Assert.Equal(maximo / trozo, enviados.Length);
                for (int i = 0; i < enviados.Length; i++)
                    Assert.StartsWith(comando + texto.Substring(i * trozo, trozo) + (comando.EndsWith("\"") ? "\")" : " ="), enviados[i]);
            }
        }

        /// <summary>
        /// A plain closing comment sends only its first two texts, Gracias and Vendedor 3, and not
        /// F-9. A custom block tagged P500 on PF220 models or P501 on PF300 models sends its linea
        /// entries instead and ignores the second text X.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), "P500")]
        [InlineData(typeof(MivolixPF220_2209), "P500")]
        [InlineData(typeof(MivolixPF300), "P501")]
        [InlineData(typeof(MivolixPF300_2204), "P501")]
        public void ComentarioFinalSimpleOPersonalizado(Type tipo, string etiqueta)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                imp.imprimeComentarioFinal("Gracias", "Vendedor 3", "", "F-9", "", "", "", "");
                imp.imprimeComentarioFinal("<custom><" + etiqueta + "><linea>Uno</linea><linea>Dos</linea></" + etiqueta + "></custom>", "X", "", "", "", "", "", "");
                Assert.Equal(new[] { "Gracias", "Vendedor 3", "Uno", "Dos" },
                    Comandos(d).Skip(1).Select(l => l.Substring("pnpdll: PFTfiscal(\"".Length).Split('"')[0]));
            }
        }

        /// <summary>
        /// BEMA21004000 answers false, 0 or an empty string to every job, and writes no journal
        /// line, not even a port opening.
        /// </summary>
        [Fact]
        public void BEMA21004000EsUnModeloDeMuestraQueNoHablaConLaImpresora()
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(typeof(BEMA21004000));
                Assert.False(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
                Assert.False(imp.RenglonesFactura("16", 2, 1.50m, "Cafe", "", 0, 0, new Dictionary<string, string>()));
                Assert.Equal(0, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "0", 3.48m, new Dictionary<string, decimal>()));
                Assert.False(imp.EncabezadoDevolucion("Ana Perez", "V1", "", "", "1", "15/12/2026", "", "1"));
                Assert.False(imp.ReporteX());
                Assert.False(imp.ReporteZ());
                Assert.False(imp.AbreDocumentoNOFiscal());
                Assert.False(imp.ProbarConexion());
                Assert.Equal("", imp.UltimaFactura());
                Assert.Empty(d.Lineas);
            }
        }
    }
}
