/*
 * Checks the finer rules the four Mivolix pnpdll drivers must keep: number formats and rounding,
 * rate codes, line and global discounts, header cuts and custom blocks, IGTF closes, device
 * refusals and members that throw. Each test opens a DiarioDePrueba journal and builds the driver
 * through Nueva from PnpdllTrabajosTests. It then drives the host-facing methods in the order a
 * sale runs: header, lines, partial close, final close. Finally it matches exact journal lines
 * with Enviado, or the slice after the port opening with Comandos. Per-model differences come as
 * InlineData rows, and rules every model shares take the Modelos list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Impresora;
using Xunit;
using static PuntoDeVenta.Tests.Pnpdll.PnpdllTrabajosTests;

namespace PuntoDeVenta.Tests.Pnpdll
{
    /// <summary>The rules the pnpdll drivers' jobs rest on: formats, codes, branches, answers.</summary>
    public class PnpdllReglasTests
    {
        /// <summary>
        /// Empty auxiliary-command dictionary, passed to every line call here that takes no
        /// auxiliary commands.
        /// </summary>
        private static readonly Dictionary<string, string> SinAux = new Dictionary<string, string>();

        /// <summary>
        /// The rate code is four digits: PF220 sends E as 0000 and PF300 sends 8 as 0800, while the
        /// 2209 and 2204 variants send the code empty.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), "E", "0000")]
        [InlineData(typeof(MivolixPF220_2209), "E", "")]
        [InlineData(typeof(MivolixPF300), "8", "0800")]
        [InlineData(typeof(MivolixPF300_2204), "E", "")]
        public void CantidadPrecioYTasaDelRenglon(Type tipo, string tasa, string codigo)
        {
            // The journal is opened before the driver is built so it also records the port opening
            // that the constructor does inside Nueva.
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                // Quantity rounds half away from zero to 3 places, the price to even at 2 places first.
                Assert.True(imp.RenglonesFactura(tasa, 0.5005m, 12.345m, "Te", "", 0, 0, SinAux));
                // The quantity is written with no leading zero, as .501, and the price keeps two
                // decimals.
                Enviado(d, "PFrenglon(\"Te\", \".501\", \"12.34\", \"" + codigo + "\") = OK");
            }
        }

        /// <summary>
        /// The line discount goes out as a separate PFrenglon named Descuento at .30, which is 10%
        /// of 2 x 1.50. Its quantity is negative: -1 on PF220, and the line's own quantity -2 on
        /// the other three models.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), "-1.000")]
        [InlineData(typeof(MivolixPF220_2209), "-2.000")]
        [InlineData(typeof(MivolixPF300), "-2.000")]
        [InlineData(typeof(MivolixPF300_2204), "-2.000")]
        public void DescuentoDeRenglonEsOtroRenglon(Type tipo, string cantidad)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                Assert.True(imp.RenglonesFactura("16", 2, 1.50m, "Cafe", "", 10, 0.30m, SinAux));
                Enviado(d, "PFrenglon(\"Descuento\", \"" + cantidad + "\", \".30\", \"1600\") = OK");
            }
        }

        /// <summary>
        /// A refund line's discount is also a separate line. 15% of 2 x 10 is 3.00, which PF220
        /// sends once as -1 x 3.00. 15% of one unit's 10 is 1.50, which the other models send as -2
        /// x 1.50.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), "-1.000", "3.00")]
        [InlineData(typeof(MivolixPF220_2209), "-2.000", "1.50")]
        [InlineData(typeof(MivolixPF300), "-2.000", "1.50")]
        [InlineData(typeof(MivolixPF300_2204), "-2.000", "1.50")]
        public void DescuentoDeRenglonDevuelto(Type tipo, string cantidad, string monto)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                // A credit note header against invoice 7 must be open before RenglonesDevolucion
                // has a document to add to.
                imp.EncabezadoDevolucion("Ana Perez", "V1", "", "", "7", "15/12/2026", "", "1");
                Assert.True(imp.RenglonesDevolucion("16", 2, 10m, "Cafe", "", 15, SinAux));
                Enviado(d, "PFrenglon(\"Descuento\", \"" + cantidad + "\", \"" + monto + "\", \"1600\") = OK");
            }
        }

        /// <summary>
        /// A surcharge alone sends no adjustment command, only the subtotal on models that send
        /// one. A 12.5% discount goes out as the share left, 100 - 12.5 = 87.5, written 87500000,
        /// and the subtotal drops from 10.00 to 8.75.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), true)]
        [InlineData(typeof(MivolixPF220_2209), false)]
        [InlineData(typeof(MivolixPF300), true)]
        [InlineData(typeof(MivolixPF300_2204), false)]
        public void DescuentoGlobalComoPorcentajeRestanteYSinRecargo(Type tipo, bool subtotal)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                imp.RenglonesFactura("0", 1, 10m, "Pan", "", 0, 0, SinAux);
                Assert.True(imp.CierreFacturaParcial(0, 5, 0, 0.5m));
                // 1.25 is 12.5% of the 10.00 line, as 0.5 in the call above is 5% of it.
                Assert.True(imp.CierreFacturaParcial(12.5m, 0, 1.25m, 0));
                string descuento = "pnpdll: PFDescuento(\"Descuento Glob.\", \"87500000\") = OK";
                // Skip(2) drops the header and line commands. PF220 and PF300 then send PFparcial
                // before and after the discount, while the 2209 and 2204 variants send only the
                // discount.
                Assert.Equal(subtotal ? new[] { "pnpdll: PFparcial() = OK (subtotal 10.00)", descuento, "pnpdll: PFparcial() = OK (subtotal 8.75)" }
                    : new[] { descuento }, Comandos(d).Skip(2));
                // The invoice is closed here so that a credit note can be opened next on the same
                // driver.
                imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "", 8.75m, null);
                imp.EncabezadoDevolucion("Ana Perez", "V1", "", "", "7", "15/12/2026", "", "1");
                imp.RenglonesDevolucion("0", 1, 10m, "Pan", "", 0, SinAux);
                Assert.True(imp.CierreDevolucionParcial(15, 0, 0, 0));
                // On a credit note the label reads Descuento Global in full, and 15% leaves 85,
                // sent as 85000000.
                Enviado(d, "PFDescuento(\"Descuento Global\", \"85000000\") = OK");
            }
        }

        /// <summary>
        /// A name longer than the model allows is cut to 38 characters on PF220 and its variant, or
        /// 80 on PF300 and its variant, and the 14-character RIF is cut to its first 12. A custom
        /// block tagged I500 or I501 supplies the name and RIF from its two linea entries instead.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), "I500", 38)]
        [InlineData(typeof(MivolixPF220_2209), "I500", 38)]
        [InlineData(typeof(MivolixPF300), "I501", 80)]
        [InlineData(typeof(MivolixPF300_2204), "I501", 80)]
        public void EncabezadoCortadoOPersonalizado(Type tipo, string etiqueta, int largo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                string nombre = new string('N', 90);
                Assert.True(imp.EncabezadoFactura(nombre, "V1234567890123", "", "", "1"));
                // Voiding the first invoice lets the second header through; while an invoice is
                // open, a new header answers false.
                imp.AnularFactura();
                Assert.True(imp.EncabezadoFactura("Ana", "V1", "<custom><" + etiqueta + "><linea>Otro Cliente</linea><linea>J-1</linea></" + etiqueta + "></custom>", "", "1"));
                Enviado(d, "PFabrefiscal(\"" + nombre.Substring(0, largo) + "\", \"V12345678901\") = OK");
                Enviado(d, "PFabrefiscal(\"Otro Cliente\", \"J-1\") = OK");
            }
        }

        /// <summary>
        /// A line with an empty description or zero quantity is still sent and the driver answers
        /// true, but the device answers ER. The close then answers 1 while the device refuses
        /// PFtotal for an invoice with no lines, and the invoice counter stays at 00000000.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos), MemberType = typeof(PnpdllTrabajosTests))]
        public void RenglonSinDescripcionOSinCantidadLoRechazaElDispositivoYNoCierra(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                Assert.True(imp.RenglonesFactura("16", 1, 1m, "", "", 0, 0, SinAux));
                Assert.True(imp.RenglonesFactura("16", 0, 1m, "Cafe", "", 0, 0, SinAux));
                Enviado(d, "PFrenglon(\"\", \"1.000\", \"1.00\", \"1600\") = ER (renglon invalido)");
                Enviado(d, "PFrenglon(\"Cafe\", \".000\", \"1.00\", \"1600\") = ER (renglon invalido)");
                Assert.Equal(1, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "2", "", 0, null));
                Assert.Equal("pnpdll: PFtotal() = ER (documento sin renglones)", d.Lineas.Last());
                Assert.Equal("00000000", imp.UltimaFactura());
            }
        }

        /// <summary>
        /// Jobs out of order all answer false: a credit note close with nothing open, a second
        /// header while an invoice is open, and X, Z or non-fiscal reports during an invoice. The
        /// journal keeps the device's refusal of PFtotal with no fiscal document open.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos), MemberType = typeof(PnpdllTrabajosTests))]
        public void RespuestasDeErrorDelDispositivo(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.False(imp.CierreDevolucion(1, "", "", "", "", "1", "1", "", "", "1", "0"));
                Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
                Assert.False(imp.EncabezadoFactura("Luis", "V1", "", "", "2"));
                Assert.False(imp.ReporteX());
                Assert.False(imp.ReporteZ());
                Assert.False(imp.AbreDocumentoNOFiscal());
                Enviado(d, "PFtotal() = ER (sin documento fiscal abierto)");
            }
        }

        /// <summary>
        /// With port COM0, the constructor's PFabrepuerto is sent with "0" and fails. The
        /// connection test and the header then answer false, and the counter queries answer empty
        /// strings instead of zero-filled numbers.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos), MemberType = typeof(PnpdllTrabajosTests))]
        public void SinPuertoNoHayConexionNiContadores(Type tipo)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo, "COM0");
                Assert.False(imp.ProbarConexion());
                Assert.Equal("", imp.UltimaFactura());
                Assert.Equal("", imp.SerialImpre());
                Assert.False(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1"));
                Enviado(d, "PFabrepuerto(\"0\") = ER");
            }
        }

        /// <summary>
        /// On every Mivolix model these four members throw NotImplementedException rather than
        /// answering.
        /// </summary>
        [Theory]
        [MemberData(nameof(Modelos), MemberType = typeof(PnpdllTrabajosTests))]
        public void LimpiarBufferYEstadosDeErrorNoSoportados(Type tipo)
        {
            using (new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.Throws<NotImplementedException>(() => imp.LimpiaBuffer());
                Assert.Throws<NotImplementedException>(() => imp.ErrorEstatus());
                Assert.Throws<NotImplementedException>(() => imp.MensajeError());
                Assert.Throws<NotImplementedException>(() => imp.ModoImpre());
            }
        }

        /// <summary>
        /// Returned lines go through ImpresoraFiscalSS rather than pnpdll. The quantity -2 is sent
        /// as 2.000 and the price 100, with the 10 taken off, as 90.00. The 42-character
        /// description is cut to 20 characters on PF220 models and 39 on PF300 models.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), 20)]
        [InlineData(typeof(MivolixPF220_2209), 20)]
        [InlineData(typeof(MivolixPF300), 39)]
        [InlineData(typeof(MivolixPF300_2204), 39)]
        public void RenglonDevueltoPorImpresoraFiscalSS(Type tipo, int largo)
        {
            using (var d = new DiarioDePrueba())
            {
                string descripcion = "Cafe molido de altura tostado oscuro 500 g";
                // No header is opened before the returned line, and the call still answers true.
                Assert.True(Nueva(tipo).DevuelveRenglon("16", -2, 100m, descripcion, "", 10));
                Assert.StartsWith("ImpresoraFiscalSS: Item_Fiscal m|" + descripcion.Substring(0, largo) + "|1600|2.000|90.00 = Item_Fiscal,", d.Lineas.Last());
                Assert.EndsWith(",200", d.Lineas.Last());
            }
        }

        /// <summary>
        /// Only the 2209 and 2204 variants take an IGTF base and payments. They send the base 10.50
        /// as 1050 in an E|B command, then each payment as a PFTfiscal line, Efectivo (02) before
        /// Divisas (20), although the dictionary lists 20 first. PF220 and PF300 answer 0 and send
        /// nothing after the line.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220), 0)]
        [InlineData(typeof(MivolixPF220_2209), 1)]
        [InlineData(typeof(MivolixPF300), 0)]
        [InlineData(typeof(MivolixPF300_2204), 1)]
        public void CierreConBaseIGTFYPagos(Type tipo, int resultado)
        {
            using (var d = new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "1");
                imp.RenglonesFactura("16", 10, 1m, "Cafe", "", 0, 0, SinAux);
                var pagos = new Dictionary<string, decimal> { { "20", 5m }, { "02", 6.6m }, { "05", 0m } };
                Assert.Equal(resultado, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "", 11.6m, pagos, 10.5m));
                string[] enviados = Comandos(d).Skip(2).ToArray();
                if (resultado == 0)
                    Assert.Empty(enviados);
                else
                {
                    Assert.Equal(new[] { "pnpdll: PFComando(\"E|B|1050\") = OK", "pnpdll: PFTfiscal(\"Efectivo 6.60\") = OK",
                        "pnpdll: PFTfiscal(\"Divisas 5.00\") = OK" }, enviados.Take(3));
                    // 11.60 of lines and the IGTF, 3% of the base 10.50.
                    Assert.EndsWith("pago total 11.92)", enviados.Last());
                }
            }
        }

        /// <summary>
        /// validarTasas compares the host's rates, keyed G, R, A and E, with the printer's. It
        /// answers an empty string when they agree, and a message naming the rate that differs,
        /// here R at 9 against the 8 accepted above.
        /// </summary>
        [Theory]
        [InlineData(typeof(MivolixPF220_2209))]
        [InlineData(typeof(MivolixPF300_2204))]
        public void ValidaLasTasasContraLasDeLaImpresora(Type tipo)
        {
            using (new DiarioDePrueba())
            {
                var imp = Nueva(tipo);
                Assert.Equal("", imp.validarTasas(new Dictionary<string, decimal> { { "G", 16 }, { "R", 8 }, { "A", 31 }, { "E", 0 } }));
                Assert.Equal("La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.",
                    imp.validarTasas(new Dictionary<string, decimal> { { "G", 16 }, { "R", 9 } }));
            }
        }
    }
}
