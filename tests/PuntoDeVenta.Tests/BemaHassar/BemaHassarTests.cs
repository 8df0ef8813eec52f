/*
 * Drives BemaFI32, BEMAFI32_2204, Hassar and HassarPanama through invoices, returns, reports,
 * non-fiscal text and queries, and checks the commands each leaves in the device journal. Each
 * test first opens a DiarioDePrueba, so the journal and device counters start empty in a new
 * folder. It then builds the model with Nueva, which loads its configuration before any job.
 * Expected commands are matched as substrings of the joined journal. Where an expectation strings
 * several packets together with the journal's line prefixes between them, it also proves they were
 * sent one right after another.
 */
using System;
using System.Collections.Generic;
using Xunit;
using Imp = global::Impresora.Impresora;

namespace PuntoDeVenta.Tests.BemaHassar
{
    /// <summary>
    /// The printer jobs of the drivers over BemaFi32.dll (BemaFI32, BEMAFI32_2204) and winfis32.dll
    /// (Hassar, HassarPanama), called as the example calls them, against the native stand-ins.
    /// </summary>
    public class BemaHassarTests
    {
        /// <summary>
        /// Shared empty auxiliary map, passed where a line carries no extra command.
        /// </summary>
        private static readonly Dictionary<string, string> SinAux = new Dictionary<string, string>();

        /// <summary>
        /// Finds the class by name in the Impresora namespace of the model's assembly and builds it
        /// with its parameterless constructor. An unknown name makes GetType return null, and
        /// CreateInstance then throws. Configuration is loaded here because every test issues jobs
        /// right away.
        /// </summary>
        private static Imp Nueva(string clase)
        {
            var imp = (Imp)Activator.CreateInstance(typeof(Imp).Assembly.GetType("Impresora." + clase));
            imp.cargarConfiguracionImpresora();
            return imp;
        }

        /// <summary>
        /// Runs one complete invoice: a header, two lines at 16% and 0%, a partial close with no
        /// discounts, and a final close that must return 1. The payment 6.73 under key 02 is the
        /// invoice total: 2 × 1.50 = 3.00 at 16% gives 3.48, plus 3.25 untaxed, gives 6.73.
        /// </summary>
        private static void Factura(Imp imp)
        {
            Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7"));
            Assert.True(imp.RenglonesFactura("16", 2, 1.50m, "Cafe", "", 0, 0, SinAux));
            Assert.True(imp.RenglonesFactura("0", 1, 3.25m, "Pan", "", 0, 0, SinAux));
            Assert.True(imp.CierreFacturaParcial(0, 0, 0, 0));
            Assert.Equal(1, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "0", 6.73m, new Dictionary<string, decimal> { { "02", 6.73m } }));
        }

        /// <summary>
        /// BemaFI32 sends quantity 2 and price 1.50 as 02000 and 0150, and BEMAFI32_2204 pads the
        /// same digits to 8 and 12 places. Both give the 0% line the code II instead of a
        /// percentage. Hassar writes the price with a comma and four decimals, and HassarPanama
        /// writes it as whole cents.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", "Bematech_FI_AbreComprobanteDeVentaEx(\"V123456789\", \"Ana Perez\", \"   Numero: 7\")",
            "Bematech_FI_VendeArticulo(\"\", \"Cafe\", \"16.00\", \"F\", \"02000\", 2, \"0150\", \"%\", \"0000\")",
            "Bematech_FI_VendeArticulo(\"\", \"Pan\", \"II\", \"F\", \"01000\", 2, \"0325\", \"%\", \"0000\")",
            "Bematech_FI_CierraCupon(\"Efectivo\", \"D\", \"%\", \"0000\", \"00,00\", \"Gracias, vuelva siempre !!!\")", "000001")]
        [InlineData("BEMAFI32_2204", "Bematech_FI_AbreComprobanteDeVentaEx(\"V123456789\", \"Ana Perez\", \"   Numero: 7\")",
            "Bematech_FI_VendeArticulo(\"\", \"Cafe\", \"16.00\", \"F\", \"00002000\", 2, \"000000000150\", \"%\", \"0000\")",
            "Bematech_FI_VendeArticulo(\"\", \"Pan\", \"II\", \"F\", \"00001000\", 2, \"000000000325\", \"%\", \"0000\")",
            "Bematech_FI_CierraCupon(\"Efectivo\", \"D\", \"%\", \"0000\", \"00,00\", \"Gracias, vuelva siempre !!!\")", "000001")]
        [InlineData("Hassar", "\"@|Ana Perez|V123456789|7\"", "\"B|Cafe|0002000|000000001,5000|1600|M|\"",
            "\"B|Pan|0001000|000000003,2500|0000|M|\"", "\"A|N.Fact: 1\")\nwinfis32: MandaPaqueteFiscal(1, \"A|Direc: \")", "00000001")]
        [InlineData("HassarPanama", "\"@|Ana Perez|V123456789\"", "\"B|Cafe|0002000|000000150|1600|M|\"",
            "\"B|Pan|0001000|000000325|0000|M|\"", "\"A|------------------------------------------\")\nwinfis32: MandaPaqueteFiscal(1, \"E|E\")", "00000001")]
        public void Factura_EnviaClienteRenglonesYCierre_YMueveLaUltimaFactura(string clase, string encabezado, string renglon1, string renglon2, string cierre, string ultima)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                // Read before the job, so the inequality below shows that the invoice advanced the
                // counter.
                string antes = imp.UltimaFactura();
                Factura(imp);
                Assert.Equal(ultima, imp.UltimaFactura());
                Assert.NotEqual(antes, ultima);
                foreach (string enviado in new[] { encabezado, renglon1, renglon2, cierre })
                    Assert.Contains(enviado, d.Texto);
            }
        }

        /// <summary>
        /// Returned lines go out as return commands. For Bematech this is DevolucionArticulo with
        /// rates 1600 and 0800. For both Hassar models it is a B packet flagged with lowercase m,
        /// where sold lines use M.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", "Bematech_FI_DevolucionArticulo(\"\", \"Jugo\", \"1600\", \"F\", \"01500\", 2, \"0300\", \"%\", \"0000\")",
            "Bematech_FI_DevolucionArticulo(\"\", \"Galleta\", \"0800\", \"F\", \"01000\", 2, \"0400\", \"%\", \"0000\")")]
        [InlineData("BEMAFI32_2204", "Bematech_FI_DevolucionArticulo(\"\", \"Jugo\", \"1600\", \"F\", \"00001500\", 2, \"000000000300\", \"%\", \"0000\")",
            "Bematech_FI_DevolucionArticulo(\"\", \"Galleta\", \"0800\", \"F\", \"00001000\", 2, \"000000000400\", \"%\", \"0000\")")]
        [InlineData("Hassar", "\"B|Jugo|0001500|000000300|1600|m|\"", "\"B|Galleta|0001000|000000400|0800|m|\"")]
        [InlineData("HassarPanama", "\"B|Jugo|0001500|000000300|1600|m|\"", "\"B|Galleta|0001000|000000400|0800|m|\"")]
        public void RenglonesDevueltosDentroDeLaFactura(string clase, string devuelto1, string devuelto2)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                string antes = imp.UltimaFactura();
                // The helper must report 1, and the journal must hold the text (total 7.80), the
                // taxed total of the invoice.
                Assert.Equal(1, FacturaConDevueltos.Correr(imp, "7"));
                Assert.NotEqual(antes, imp.UltimaFactura());
                foreach (string enviado in new[] { devuelto1, devuelto2, " (total 7.80)" })
                    Assert.Contains(enviado, d.Texto);
            }
        }

        /// <summary>
        /// The header carries affected invoice 7 and its date, and the line is quantity 1.5 at 2.00
        /// and rate 8. The closing text carries the number 9 given to CierreDevolucion.
        /// HassarPanama reports no last credit note, so its expected counter is empty.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", "Bematech_FI_AbreNotaDeCredito(\"Ana Perez\", \"\", \"V123456789\", \"15\", \"12\", \"26\", \"02\", \"25\", \"12\", \"7\", \"\")",
            "Bematech_FI_VendeArticulo(\"\", \"Cafe\", \"08.00\", \"F\", \"01500\", 2, \"0200\", \"%\", \"0000\")", "Bematech_FI_FinalizarCierreCupon(\"N° Documento: 9\")", "000001")]
        [InlineData("BEMAFI32_2204", "Bematech_FI_AbreNotaDeCredito(\"Ana Perez\", \"\", \"V123456789\", \"15\", \"12\", \"26\", \"02\", \"25\", \"12\", \"7\", \"\")",
            "Bematech_FI_VendeArticulo(\"\", \"Cafe\", \"08.00\", \"F\", \"00001500\", 2, \"000000000200\", \"%\", \"0000\")", "Bematech_FI_FinalizarCierreCupon(\"N° Documento: 9\")", "000001")]
        [InlineData("Hassar", "\"@|Ana Perez|V123456789|7||15/12/2026|", "\"B|Cafe|0001500|000000200|0800|M|\"", "\"A|Dev: 9\"", "00000001")]
        [InlineData("HassarPanama", "\"@|Ana Perez|V123456789|7||15/12/2026|", "\"B|Cafe|0001500|000000200|0800|M|\"", "\"E|E\"", "")]
        public void Devolucion_EnviaFacturaAfectadaRenglonYCierre(string clase, string encabezado, string renglon, string cierre, string ultimaNC)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                Assert.True(imp.EncabezadoDevolucion("Ana Perez", "V123456789", "", "", "7", "15/12/2026 10:30", "", "1"));
                Assert.True(imp.RenglonesDevolucion("8", 1.5m, 2m, "Cafe", "", 0, SinAux));
                Assert.True(imp.CierreDevolucionParcial(0, 0, 0, 0));
                Assert.True(imp.CierreDevolucion(1, "", "", "", "", "9", "1", "", "", "1", "0"));
                Assert.Equal(ultimaNC, imp.UltimaNC());
                foreach (string enviado in new[] { encabezado, renglon, cierre })
                    Assert.Contains(enviado, d.Texto);
            }
        }

        /// <summary>
        /// Hassar sends 9|X|N and 9|Z|S, and HassarPanama sends its X as 9|X|X. After one Z in a
        /// new folder, every model reports 0001.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", "Bematech_FI_LecturaX()", "Bematech_FI_ReduccionZ(\"\", \"\")", "0001")]
        [InlineData("BEMAFI32_2204", "Bematech_FI_LecturaX()", "Bematech_FI_ReduccionZ(\"\", \"\")", "0001")]
        [InlineData("Hassar", "\"9|X|N\"", "\"9|Z|S\"", "0001")]
        [InlineData("HassarPanama", "\"9|X|X\"", "\"9|Z|S\"", "0001")]
        public void ReportesXyZ_YElZMueveElUltimoZ(string clase, string x, string z, string ultimoZ)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                Assert.True(imp.ReporteX());
                Assert.Contains(x, d.Texto);
                // The X report must not send the Z command.
                Assert.DoesNotContain(z, d.Texto);
                Assert.True(imp.ReporteZ());
                Assert.Contains(z, d.Texto);
                Assert.Equal(ultimoZ, imp.UltimoZ());
            }
        }

        /// <summary>
        /// Counters are seeded before the model is built. Both Bematech rows expect the credit-note
        /// number to equal the invoice counter, 41. Hassar expects its own counter, 12, and
        /// HassarPanama returns an empty string.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", "bemafi32", "BE0050100000001", "000041", "000041", "0005")]
        [InlineData("BEMAFI32_2204", "bemafi32", "BE0050100000001", "000041", "000041", "0005")]
        [InlineData("Hassar", "winfis32", "HAS1000123", "00000041", "00000012", "0005")]
        [InlineData("HassarPanama", "winfis32", "HAS1000123", "00000041", "", "0005")]
        public void Consultas_LeenSerialYContadoresDelDispositivo(string clase, string dispositivo, string serial, string factura, string nc, string z)
        {
            using (new DiarioDePrueba())
            {
                // The key depends on the library: bemafi32.coo or winfis32.factura for invoices.
                // winfis32.nc is seeded for every model, though only Hassar reports it.
                Stubs.Dispositivo.Guardar(dispositivo == "bemafi32" ? "bemafi32.coo" : "winfis32.factura", 41);
                Stubs.Dispositivo.Guardar("winfis32.nc", 12);
                Stubs.Dispositivo.Guardar(dispositivo == "bemafi32" ? "bemafi32.reducciones" : "winfis32.z", 5);
                Imp imp = Nueva(clase);
                Assert.True(imp.ProbarConexion());
                Assert.Equal(serial, imp.SerialImpre());
                Assert.Equal(factura, imp.UltimaFactura());
                Assert.Equal(nc, imp.UltimaNC());
                Assert.Equal(z, imp.UltimoZ());
            }
        }

        [Theory]
        [InlineData("Hassar")]
        [InlineData("HassarPanama")]
        public void NoFiscal_EnviaCadaLineaEnTramosDe42(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                string larga = new string('x', 42) + "fin";
                Assert.True(imp.AbreDocumentoNOFiscal());
                Assert.True(imp.RenglonDocumentoNOFiscal("hola mundo"));
                Assert.True(imp.RenglonDocumentoNOFiscal(larga));
                Assert.False(imp.RenglonDocumentoNOFiscal(""));
                Assert.True(imp.CierreDocumentoNOFiscal(""));
                Assert.Contains("\"H\")\nwinfis32: MandaPaqueteFiscal(1, \"I|hola mundo\")\nwinfis32: MandaPaqueteFiscal(1, \"I|" + new string('x', 42) + "\")\n"
                    + "winfis32: MandaPaqueteFiscal(1, \"I|fin\")\nwinfis32: MandaPaqueteFiscal(1, \"J\")", d.Texto);
            }
        }

        /// <summary>
        /// Bematech prints non-fiscal text as a management report opened with code 01, and its
        /// close throws NotImplementedException.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32")]
        [InlineData("BEMAFI32_2204")]
        public void NoFiscal_Bematech_EnviaLasLineasYNoCierra(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                Assert.True(imp.AbreDocumentoNOFiscal());
                Assert.True(imp.RenglonDocumentoNOFiscal("hola mundo"));
                Assert.Throws<NotImplementedException>(() => imp.CierreDocumentoNOFiscal(""));
                Assert.Contains("Bematech_FI_AbreInformeGerencial(\"01\")\nBemaFi32: Bematech_FI_InformeGerencial(\"hola mundo\")", d.Texto);
            }
        }

        /// <summary>
        /// Cancelling the invoice just opened must leave the last-invoice counter as it was. The
        /// drawer command must end the very last journal line.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", "Bematech_FI_AnulaCupon()", "Bematech_FI_AccionaGaveta()")]
        [InlineData("BEMAFI32_2204", "Bematech_FI_AnulaCupon()", "Bematech_FI_AccionaGaveta()")]
        [InlineData("Hassar", "\"D|Comprobante cancelado|0,000|C|0000\"", "MandaPaqueteFiscal(1, \"{\")")]
        [InlineData("HassarPanama", "\"D|Comprobante cancelado|0,000|C|0000\"", "MandaPaqueteFiscal(1, \"{\")")]
        public void AnularYGaveta_CancelanLaFacturaAbiertaSinMoverLaUltima(string clase, string anular, string gaveta)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                string antes = imp.UltimaFactura();
                Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7"));
                Assert.True(imp.AnularFactura());
                Assert.Contains(anular, d.Texto);
                Assert.Equal(antes, imp.UltimaFactura());
                Assert.True(imp.AbrirGaveta());
                Assert.EndsWith(gaveta, d.Lineas[d.Lineas.Length - 1]);
            }
        }

        [Theory]
        [InlineData("BemaFI32")]
        [InlineData("BEMAFI32_2204")]
        [InlineData("Hassar")]
        [InlineData("HassarPanama")]
        public void Reimprimir_NoEnviaNada(string clase)
        {
            // ReimprimeFactura reports false and both reprint-by-number calls report true. The
            // journal's line count stays the same, so none of them reaches the device.
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                int lineas = d.Lineas.Length;
                Assert.False(imp.ReimprimeFactura());
                Assert.True(imp.ReimprimirFactura("7"));
                Assert.True(imp.ReimprimirNotaDeCredito("7"));
                Assert.Equal(lineas, d.Lineas.Length);
            }
        }

        /// <summary>
        /// The 130-character comment must show three full 42-character A packets in a row, then E|A
        /// and the seller line from imprimeComentarioFinal. HassarPanama prefixes that seller line
        /// with Vendedor :.
        /// </summary>
        [Theory]
        [InlineData("Hassar", "\"A|vendedor\"")]
        [InlineData("HassarPanama", "\"A|Vendedor : vendedor\"")]
        public void Comentarios_DeRenglonEnTramosDe42_YFinal(string clase, string vendedor)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7"));
                Assert.True(imp.RenglonesComentario(new string('c', 130)));
                imp.imprimeComentarioFinal("", "vendedor", "", "", "", "", "", "");
                Assert.Contains("\"A|" + new string('c', 42) + "\")\nwinfis32: MandaPaqueteFiscal(1, \"A|" + new string('c', 42) + "\")\n"
                    + "winfis32: MandaPaqueteFiscal(1, \"A|" + new string('c', 42) + "\")\nwinfis32: MandaPaqueteFiscal(1, \"E|A\")\n"
                    + "winfis32: MandaPaqueteFiscal(1, " + vendedor + ")", d.Texto);
            }
        }

        /// <summary>
        /// Assert.Throws with a Type demands that exact type. So the rows also pin
        /// NotImplementedException for Bematech and NotSupportedException for Hassar.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", typeof(NotImplementedException))]
        [InlineData("BEMAFI32_2204", typeof(NotImplementedException))]
        [InlineData("Hassar", typeof(NotSupportedException))]
        [InlineData("HassarPanama", typeof(NotSupportedException))]
        public void NoSoportados_LanzanComoDiceElCodigo(string clase, Type excepcion)
        {
            using (new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                // Every model refuses these four calls. Bematech also refuses comment lines and
                // the final comment, while Hassar refuses ErrorEstatus.
                var llamadas = new List<Action> { () => imp.LimpiaBuffer(), () => imp.MensajeError(), () => imp.Modelo2(), () => imp.ModoImpre() };
                if (excepcion == typeof(NotImplementedException))
                    llamadas.AddRange(new Action[] { () => imp.RenglonesComentario("c"), () => imp.imprimeComentarioFinal("c", "", "", "", "", "", "", "") });
                else
                    llamadas.Add(() => imp.ErrorEstatus());
                foreach (Action llamada in llamadas)
                    Assert.Throws(excepcion, llamada);
            }
        }
    }
}
