/*
 * Builds each driver by class name through reflection, loads its configuration, and runs single
 * calls against a stubbed device whose command log DiarioDePrueba captures. It then looks for
 * exact command text in that log. The rows compare how the four driver classes render the same
 * inputs. Some tests preset stub values such as sensors before the call, and others check that a
 * refused command makes the driver return false.
 */
using System;
using System.Collections.Generic;
using Impresora;
using Xunit;
using Imp = global::Impresora.Impresora;

namespace PuntoDeVenta.Tests.BemaHassar
{
    /// <summary>
    /// The rules the jobs of BemaFI32, BEMAFI32_2204, Hassar and HassarPanama rest on: amounts,
    /// quantities and rates as sent, discounts and surcharges, payments, status decoding and the
    /// branches on the device's answers.
    /// </summary>
    public class BemaHassarReglasTests
    {
        private static readonly Dictionary<string, string> SinAux = new Dictionary<string, string>();

        /// <summary>
        /// Resolves the class by name in the assembly that holds Impresora and calls
        /// cargarConfiguracionImpresora before returning it.
        /// </summary>
        private static Imp Nueva(string clase)
        {
            var imp = (Imp)Activator.CreateInstance(typeof(Imp).Assembly.GetType("Impresora." + clase));
            imp.cargarConfiguracionImpresora();
            return imp;
        }

        /// <summary>
        /// On Bema, rate 16 becomes 16.00, quantity 2.5 becomes 02500 (thousandths), price 12.345
        /// becomes 1234 (cents, truncated) and discount 5.25 becomes 0525. Rate 0 sends II with no
        /// discount fields, and the 2204 driver widens quantity to 8 digits and price to 12.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", "16", 2.5, 12.345, 0, "\"16.00\", \"F\", \"02500\", 2, \"1234\", \"%\", \"0000\")")]
        [InlineData("BemaFI32", "8", 1, 100, 5.25, "\"08.00\", \"F\", \"01000\", 2, \"10000\", \"%\", \"0525\")")]
        [InlineData("BemaFI32", "0", 1, 1, 0, "\"II\", \"F\", \"01000\", 2, \"0100\"")]
        [InlineData("BEMAFI32_2204", "31", 2.5, 12.345, 5.25, "\"31.00\", \"F\", \"00002500\", 2, \"000000001234\", \"%\", \"0525\")")]
        [InlineData("Hassar", "16", 2.5, 12.05, 0, "|0002500|000000012,0500|1600|M|")]
        [InlineData("Hassar", "12.5", 1, 100, 10, "|0001000|000000090,000|1250|M|")]
        [InlineData("HassarPanama", "7", 1.5, 12.999, 0, "|0001500|000001299|0700|M|")]
        [InlineData("HassarPanama", "0", 1, 100, 10, "|0001000|000009000|0000|M|")]
        public void Renglon_CantidadPrecioTasaYDescuentoComoLosEnvia(string clase, string tasa, double cantidad, double precio, double descuento, string esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7");
                Assert.True(imp.RenglonesFactura(tasa, (decimal)cantidad, (decimal)precio, "Cafe", "", (decimal)descuento, 0, SinAux));
                // Hassar sends quantity in thousandths over 7 digits and the rate in hundredths
                // (12.5 gives 1250), with a 10% discount applied to the price, so 100 goes out as
                // 90. HassarPanama truncates the price to cents, so 12.999 gives 1299 over 9
                // digits.
                Assert.Contains(esperado, d.Texto);
            }
        }

        /// <summary>
        /// Bema sends the net of discount and surcharge: 10 less 2.5 gives D 0750, 3 less 1 gives A
        /// 0200, and zero gives A 0000.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", 10, 2.5, "Bematech_FI_IniciaCierreCupon(\"D\", \"%\", \"0750\")")]
        [InlineData("BemaFI32", 1, 3, "Bematech_FI_IniciaCierreCupon(\"A\", \"%\", \"0200\")")]
        [InlineData("BemaFI32", 0, 0, "Bematech_FI_IniciaCierreCupon(\"A\", \"%\", \"0000\")")]
        [InlineData("BEMAFI32_2204", 1, 3, "Bematech_FI_IniciaCierreCupon(\"A\", \"%\", \"0200\")")]
        [InlineData("BEMAFI32_2204", 2, 2, null)]
        [InlineData("Hassar", 12.5, 0, "\"D|Descuento Global|087,500|D|0000\"")]
        [InlineData("Hassar", 0, 5, null)]
        [InlineData("HassarPanama", 10, 0, "\"D|10.00%|10,00|D|1\"")]
        public void CierreParcial_DescuentoYRecargoGlobales(string clase, double descuento, double recargo, string esperado)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7");
                // The line count taken before the close lets a null row prove that nothing was
                // sent, as happens with equal values on the 2204 driver or with only a surcharge
                // on Hassar.
                int antes = d.Lineas.Length;
                Assert.True(imp.CierreFacturaParcial((decimal)descuento, (decimal)recargo, 0, 0));
                if (esperado == null)
                    Assert.Equal(antes, d.Lineas.Length);
                else
                    Assert.Contains(esperado, d.Texto);
            }
        }

        [Fact]
        public void CierreConIGTF_EnviaLaBaseYCadaPagoEnElOrdenDeLaTabla()
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva("BEMAFI32_2204");
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7");
                // The driver sends the IGTF base first, then Efectivo (code 02) before Divisas
                // (code 20) despite the map's order. The zero payment under code 09 does not
                // appear between them.
                var pagos = new Dictionary<string, decimal> { { "20", 3.27m }, { "02", 6.73m }, { "09", 0m } };
                Assert.Equal(1, imp.CierreFacturaFinal(1, "", "", "", "", "7", "1", "", "", "1", "0", 10m, pagos, 3.27m));
                Assert.Contains("Bematech_FI_IniciaCierreCuponIGTF(\"00000000000327\")\nBemaFi32: Bematech_FI_EfectuaFormaPago(\"Efectivo\", \"000000000673\")\n"
                    + "BemaFi32: Bematech_FI_EfectuaFormaPago(\"Divisas\", \"000000000327\")\nBemaFi32: Bematech_FI_FinalizarCierreCupon(", d.Texto);
                // The invoice counter reads back as six digits.
                Assert.Equal("000001", imp.UltimaFactura());

                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "8");
                // With a null payment map, the whole total of 10 goes as a single Efectivo payment
                // of 1000 cents.
                imp.CierreFacturaFinal(1, "", "", "", "", "8", "1", "", "", "1", "0", 10m, null, 0m);
                Assert.Contains("Bematech_FI_EfectuaFormaPago(\"Efectivo\", \"000000001000\")", d.Texto);
            }
        }

        /// <summary>
        /// For the stubbed sensor byte, 0 and 0x02 raise nothing, while 0x05 and 0xC0 each give two
        /// space-padded messages joined into the ErrorStatusException text.
        /// </summary>
        [Theory]
        [InlineData("BemaFI32", 0, null)]
        [InlineData("BemaFI32", 0x02, null)]
        [InlineData("BemaFI32", 0x05, " Cabeza levantada  Sin papel ")]
        [InlineData("BEMAFI32_2204", 0xC0, " Tecla PAPER presionada  Jumper en intervención técnica ")]
        public void ErrorEstatus_DecodificaLosSensores(string clase, int sensores, string mensaje)
        {
            using (new DiarioDePrueba())
            {
                Stubs.Dispositivo.Guardar("bemafi32.sensores", sensores);
                Imp imp = Nueva(clase);
                if (mensaje == null)
                    Assert.True(imp.ErrorEstatus());
                else
                    Assert.Equal(mensaje, Assert.Throws<ErrorStatusException>(() => imp.ErrorEstatus()).Message);
            }
        }

        /// <summary>
        /// A zero quantity, or an empty description on the Hassar drivers, makes the line fail even
        /// though the command still appears in the log.
        /// </summary>
        [Theory]
        [InlineData("Hassar", "Cafe", 0)]
        [InlineData("Hassar", "", 1)]
        [InlineData("HassarPanama", "", 1)]
        [InlineData("BemaFI32", "Cafe", 0)]
        [InlineData("BEMAFI32_2204", "Cafe", 0)]
        public void RenglonRechazado_NoSeDaPorBueno(string clase, string descripcion, int cantidad)
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7");
                Assert.False(imp.RenglonesFactura("16", cantidad, 1.5m, descripcion, "", 0, 0, SinAux));
                Assert.Contains(clase.StartsWith("Bema", StringComparison.OrdinalIgnoreCase) ? "Bematech_FI_VendeArticulo(\"\", \"Cafe\", " : "\"B|" + descripcion + "|000", d.Texto);
            }
        }

        [Theory]
        [InlineData("Hassar")]
        [InlineData("HassarPanama")]
        public void ConUnaFacturaAbiertaRechazaOtroEncabezadoYElZ(string clase)
        {
            using (new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                // While an invoice is open, a second header and a Z are refused. After the cancel,
                // the Z goes through and its counter reads 0001.
                Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7"));
                Assert.False(imp.EncabezadoFactura("Luis Gil", "V987654321", "", "", "8"));
                Assert.False(imp.ReporteZ());
                Assert.True(imp.AnularFactura());
                Assert.True(imp.ReporteZ());
                Assert.Equal("0001", imp.UltimoZ());
            }
        }

        // With no document open the printer refuses the close, and the model says so.
        [Theory]
        [InlineData("BemaFI32")]
        [InlineData("BEMAFI32_2204")]
        [InlineData("HassarPanama")]
        public void CierreRechazadoNoSeDaPorBueno(string clase)
        {
            using (new DiarioDePrueba())
            {
                Imp imp = Nueva(clase);
                Assert.Equal(0, imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", "1", "0", 1m, null));
                Assert.False(imp.CierreDevolucion(1, "", "", "", "", "1", "1", "", "", "1", "0"));
            }
        }

        [Fact]
        public void BemaFI32_ModeloNoHaceUnReporteZ()
        {
            using (var d = new DiarioDePrueba())
            {
                // Asking for the model sends no Z-reduction command.
                Assert.Equal("BEMATECH", Nueva("BemaFI32").Modelo());
                Assert.DoesNotContain("ReduccionZ", d.Texto);
            }
        }

        // A code over 12 characters only by its spaces is not cut on the returned line.
        [Fact]
        public void BemaFI32_CodigoLargoSoloPorSusEspaciosEnRenglonDevuelto()
        {
            using (var d = new DiarioDePrueba())
            {
                Imp imp = Nueva("BemaFI32");
                imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", "7");
                Assert.True(imp.DevuelveRenglon("16", 1, 2m, "Jugo", "AB CD EF GH I", 0));
                Assert.Contains("Bematech_FI_DevolucionArticulo(\"AB CD EF GH I\", \"Jugo\"", d.Texto);
            }
        }

        [Theory]
        [InlineData("Hassar")]
        [InlineData("HassarPanama")]
        public void PuertoDeDosCifras(string clase)
        {
            using (var d = new DiarioDePrueba())
            {
                // A port name of COM12 opens fiscal port 12, so both digits are read.
                Activator.CreateInstance(typeof(Imp).Assembly.GetType("Impresora." + clase), "COM12");
                Assert.Contains("OpenComFiscal(12, 0)", d.Texto);
            }
        }

        [Fact]
        public void ValidarTasas_ComparaConLasAlicuotasDeLaImpresora()
        {
            using (new DiarioDePrueba())
            {
                Imp imp = Nueva("BEMAFI32_2204");
                // Letter-keyed rates are compared with the stubbed device's rates: an exact match
                // returns an empty string, and changing R to 9 yields the reduced-rate message.
                var tasas = new Dictionary<string, decimal> { { "G", 16m }, { "R", 8m }, { "A", 31m }, { "II", 3m } };
                Assert.Equal("", imp.validarTasas(tasas));
                tasas["R"] = 9m;
                Assert.StartsWith("La tasa Reducida", imp.validarTasas(tasas));
            }
        }
    }
}
