/*
 * Calls VmaxComClass commands on an open port and checks each return code, the Retorno* struct it
 * fills, and the journal lines the device recorded. Enviado strips the device prefix and the
 * port-opening line, so the expected arrays list only the commands themselves; a refused command
 * appears with " (NAK)" appended. One instance keeps its invoice, credit-note and Z counters
 * across calls within a test, which is why later numbers follow from earlier AbrirCF, Cancelar and
 * ReporteZ calls. UnaOrdenFallidaConservaLaUltimaRespuestaBuena pins down that a failed call
 * leaves the last good Retorno values in place.
 */
using System.Linq;
using VmaxComVe;
using Xunit;

namespace PuntoDeVenta.Tests.VmaxComVe
{
    /// <summary>
    /// VmaxComClass's own commands through the vmax3fpi stand-in: what each one sends (the
    /// journal) and what it parses from the reply (the Retorno structs).
    /// </summary>
    public class VmaxComClassTests
    {
        /// <summary>
        /// Return codes as the tests compare them. INVALID_FUNCTION is what ConfigurarRif,
        /// ConfigurarDatosFiscalizacion and ObtenerFuente return, and those calls send nothing.
        /// </summary>
        private const uint NAK = 21, INVALID_PARAM = 4098, INVALID_FUNCTION = 65534, UNKNOWN_ERROR = 65535;

        /// <summary>
        /// Asserting 0 here means a later failure in a test cannot come from the port opening.
        /// </summary>
        private static VmaxComClass Abierta()
        {
            var v = new VmaxComClass();
            Assert.Equal(0u, v.AbrirPuerto("COM1"));
            return v;
        }

        /// <summary>The journal lines after the port opening, without the device's name.</summary>
        private static string[] Enviado(DiarioDePrueba d)
        {
            // Assumes every journal line starts with the ten-character "vmax3fpi: " prefix. A
            // shorter line would make Substring throw ArgumentOutOfRangeException.
            return d.Lineas.Select(l => l.Substring("vmax3fpi: ".Length)).Where(l => !l.StartsWith("OpenSerialPort")).ToArray();
        }

        /// <summary>
        /// "com2" is upper-cased and a bare "4" becomes COM4, always at 9600. "COM0" is attempted
        /// but returns 1, while "LPT1", "" and "COMx" are refused without any OpenSerialPort line.
        /// </summary>
        [Theory]
        [InlineData("COM3", 0u, "OpenSerialPort COM3 9600")]
        [InlineData("com2", 0u, "OpenSerialPort COM2 9600")]
        [InlineData("4", 0u, "OpenSerialPort COM4 9600")]
        [InlineData("COM0", 1u, "OpenSerialPort COM0 9600")]
        [InlineData("LPT1", INVALID_PARAM, null)]
        [InlineData("", INVALID_PARAM, null)]
        [InlineData("COMx", UNKNOWN_ERROR, null)]
        public void AbrirPuertoTomaCOMnOUnNumeroA9600(string puerto, uint esperado, string diario)
        {
            using (var d = new DiarioDePrueba())
            {
                var v = new VmaxComClass();
                Assert.Equal(esperado, v.AbrirPuerto(puerto));
                // CerrarPuerto returns 0 and is journaled even after a refused opening.
                Assert.Equal(0u, v.CerrarPuerto());
                Assert.Equal(diario == null ? new[] { "vmax3fpi: CloseSerialPort" } : new[] { "vmax3fpi: " + diario, "vmax3fpi: CloseSerialPort" }, d.Lineas);
            }
        }

        [Fact]
        public void ConsultasDeEstadoEInformacion()
        {
            using (var d = new DiarioDePrueba())
            {
                var v = Abierta();
                Assert.Equal(0u, v.ObtenerEstado());
                Assert.Equal("0", v.RetornoObtenerEstado.sStatusFiscal);
                Assert.Equal(0, v.RetornoObtenerEstado.bCK_STI + v.RetornoObtenerEstado.bCK_PRT + v.RetornoObtenerEstado.bCK_VAL);
                Assert.Equal(0u, v.ObtenerEstadoImpresora());
                Assert.Equal("0", v.RetornoStatusImpresora.sStatus);
                Assert.Equal(0u, v.ObtenerVersionFirmware());
                Assert.Equal("2.05", v.RetornoVersionFirmware.sVersionFw);
                Assert.Equal(0u, v.ObtenerCaracteristicasFirmware());
                var c = v.RetornoObtenerCaracteristicasFirmware;
                // The casts to ushort are needed because a boxed int never equals a boxed ushort,
                // so each expected element must have the field's exact type.
                Assert.Equal(new object[] { "058", (ushort)2, (ushort)5, "VMAX", "VMAX3", (ushort)40, 2000u, 8192u, 2000u, "8192" },
                    new object[] { c.sIdPais, c.usVersionFwH, c.usVersionFwL, c.sMarca, c.sModelo, c.usIdMecanismo, c.uiCapacidadMf, c.uiCapacidadMa, c.usCapacidadRestanteMf, c.sCapacidadRestanteMa });
                Assert.Equal(0u, v.ObtenerDatosSerializacion());
                var s = v.RetornoObtenerDatosSerializacion;
                Assert.Equal(new[] { "VMX1000001", "IMP1000001", "KIT1000001", "MA01000001", "MF01000001" }, new[] { s.sSerialFiscal, s.sSerialPrinter, s.sSerialKit, s.sSerialMa, s.sSerialMf });
                Assert.Equal(0u, v.ObtenerDatosFiscalizacion());
                var f = v.RetornoObtenerDatosFiscalizacion;
                Assert.Equal(new object[] { "Comercio de Prueba C.A.", "J000000001", (ushort)1600, (ushort)800, (ushort)3100 },
                    new object[] { f.sRazonSocialContribuyente, f.sRifContribuyente, f.usTasa1, f.usTasa2, f.usTasa3 });
                Assert.Equal(0u, v.ObtenerInfoSD());
                Assert.Equal(0u, v.ObtenerAnchoCarro());
                Assert.Equal(0u, v.ObtenerReporteInformativo());
                var mi = v.RetornoMI;
                Assert.Equal(new object[] { "SENIAT", "J000000001", 1600u, 800u, 3100u, 2u, "Bolivares", "Bs.", "VMX1000001", "300" },
                    new object[] { mi.sDescriptorOrganismoHacienda, mi.sRif, mi.sTasa_1, mi.sTasa_2, mi.sTasa_3, mi.sNumDecimales, mi.sDescMoneda, mi.sAbreviacionMoneda, mi.sSerial, mi.sTasaIGTF });
                Assert.Equal(0u, v.ObtenerInfoVcom());
                var i = v.RetornoObtenerInfoVcom;
                Assert.Equal(new[] { "VCOM-IW", "1.3.7", "VMX1000001", "00:1A:2B:3C:4D:5E" }, new[] { i.sModelo, i.sVersion, i.sTerminalId, i.sMacAddr });
                Assert.Equal(0, v.ObtenerEstadoConexion());
                Assert.Equal("CONNECTED", v.RetornoObtenerEstadoConexion.sEstado);
                string version = null;
                v.GetVersion(ref version);
                Assert.StartsWith("VMAXCOM.DLL v1.10.058 vmax3fpi", version);
                string net = "v4.0";
                Assert.True(v.VersionNetFrameWork(ref net));
                // Eleven queries send eleven commands. GetVersion and VersionNetFrameWork add
                // nothing to the journal.
                Assert.Equal(new[] { "_", "e", "c", "!", "\"", "&", "g", "J", "Y0", "\u00b0", "\u00b4" }, Enviado(d));
            }
        }

        [Fact]
        public void ConfiguraFechaHoraLineasFuenteYRed()
        {
            using (var d = new DiarioDePrueba())
            {
                var v = Abierta();
                Assert.Equal(0u, v.ConfigurarFechaHora("01022025", "1030"));
                Assert.Equal(0u, v.ObtenerFechaHora());
                Assert.Equal("01022025", v.RetornoObtenerFechaHora.sFecha);
                Assert.Equal("1030", v.RetornoObtenerFechaHora.sHora);
                // Day 32, month 13 and hour 25 are refused, and the command is journaled with "
                // (NAK)".
                Assert.Equal(NAK, v.ConfigurarFechaHora("32132025", "2500"));
                Assert.Equal(INVALID_FUNCTION, v.ConfigurarRif("J123456789"));
                Assert.Equal(INVALID_FUNCTION, v.ConfigurarDatosFiscalizacion("X", "Y", "J1", 1600, 800, 3100));
                Assert.Equal(INVALID_FUNCTION, v.ObtenerFuente());
                Assert.Equal(0u, v.ConfigurarLineasEncabezado(3, "Gracias por su compra"));
                Assert.Equal(0u, v.ConfigurarLineasCola(1, "A\u00f1o nuevo"));
                Assert.Equal(0u, v.ConfigurarLineasCola(2, ""));
                Assert.Equal(0u, v.ObtenerLineasEncabezado(3));
                Assert.Equal(NAK, v.ObtenerLineasCola(12));
                Assert.Equal(0u, v.ConfigurarFuente(1, 48));
                Assert.Equal(0, v.EstablecerRedInalambrica("MiRed", "secreta"));
                Assert.Equal(0, v.ObtenerInfoRed());
                Assert.Equal(new[] { "192.168.1.100", "MiRed", "Very Good" }, new[] { v.RetornoObtenerInfoRed.sIpAddress, v.RetornoObtenerInfoRed.sSsid, v.RetornoObtenerInfoRed.sSignalQty });
                Assert.Equal(0, v.ObtenerListaRedes());
                Assert.Equal("MiRed", v.RetornoObtenerListaRedes.sListaRedes);
                Assert.Equal(0, v.EstablecerUrl("http://fiscal.example/api"));
                Assert.Equal(0, v.ObtenerUrl());
                Assert.Equal("http://fiscal.example/api", v.RetornoObtenerUrl.sUrl);
                Assert.Equal(0, v.EstablecerClave("1234"));
                // EstablecerClave returns a ushort, so NAK is cast to match. An empty key is
                // refused after being sent.
                Assert.Equal((ushort)NAK, v.EstablecerClave(""));
                Assert.Equal(new[]
                {
                    "C|01022025|1030", "f", "C|32132025|2500 (NAK)",
                    "!", "F|3|1|Gracias por su compra", "!", "F|1|0|A?o nuevo", "!", "F|2|0|;;;" + new string(' ', 37),
                    "(|3|1", "(|12|0 (NAK)", ":|1|48|0",
                    "\u00b5|<1C>|MiRed|<1C>|secreta", "\u00b1", "\u00bf",
                    "\u00b0", "\u00b7|<1C>|http://fiscal.example/api", "\u00b0", "\u00b3",
                    "\u00b8|<1C>|1234", "\u00b8|<1C>| (NAK)",
                }, Enviado(d));
            }
        }

        [Fact]
        public void FacturaNotaDeCreditoAnulacionYDocumentoNoFiscal()
        {
            using (var d = new DiarioDePrueba())
            {
                var v = Abierta();
                // Document type "1" opens an invoice with four lines: the open command, client,
                // RIF and a 40-dash rule. Type "2" with original-document data adds four more
                // lines for the credit note.
                Assert.Equal(0u, v.AbrirCF("Ana Perez", "V123", "1", "", "", "", ""));
                Assert.Equal(1u, v.RetornoAbrirFactura.uiNumeroFactura);
                Assert.Equal(0u, v.ObtenerEstado());
                Assert.Equal("1", v.RetornoObtenerEstado.sStatusFiscal);
                // The quantity is in thousandths and the price in céntimos: 2000 × 150 / 1000 =
                // 300, sent as "0000000300".
                Assert.Equal(0u, v.Item("Cafe", "2000", "150", "1", "1"));
                Assert.Equal(0u, v.ItemDesc("Promo", "1000", "50", "1", "0"));
                Assert.Equal(0u, v.Item("Pan", "1000", "325", "0", "1"));
                Assert.Equal(0u, v.Subtotal());
                Assert.Equal(new object[] { 615u, 615.0 }, new object[] { v.RetornoSubtotal.uiSubtotal, v.RetornoSubtotal.llSubtotal });
                Assert.Equal(0u, v.DescuentoCF("Global", "25", "0", "0", "0"));
                Assert.Equal(0u, v.RecargoCF("Servicio", "0", "10", "0", "0", "0"));
                Assert.Equal(0u, v.SubtotalT("300"));
                var it = v.RetornoSubtotalIT;
                Assert.Equal(new object[] { 611.0, 300.0, 260.0, 42.0, 2u, 9.0 }, new object[] { it.llSubtotal, it.llTotVenta_E, it.llTotVenta_G, it.llTotAlicuotaG, it.uiCantidadItems, it.llTotIGTF });
                Assert.Equal(0u, v.SubtotalT_sinRetorno("300"));
                Assert.Equal(611u, v.RetornoSubtotal.uiSubtotal);
                Assert.Equal(0, v.PagoCF("611", "Efectivo", 1));
                Assert.Equal(0u, v.Cerrar());
                // The credit note gets number 1 from its own counter, separate from the invoice
                // counter.
                Assert.Equal(0u, v.AbrirCF("Ana Perez", "V123", "2", "1", "VMX1000001", "01/12/2026", "10:30"));
                Assert.Equal(1u, v.RetornoAbrirFactura.uiNumeroFactura);
                Assert.Equal(0u, v.ItemDev("Cafe", "1000", "150", "1", "1"));
                Assert.Equal(0u, v.Cerrar());
                Assert.Equal(0u, v.AbrirCF("Luis", "V9", "1", "", "", "", ""));
                Assert.Equal(0u, v.Cancelar());
                Assert.Equal(0u, v.AbrirCF("Luis", "V9", "1", "", "", "", ""));
                // The cancelled invoice still used number 2, so the reopened one is 3 and 2 is
                // reported as the last cancelled.
                Assert.Equal(new[] { 3u, 2u }, new[] { v.RetornoAbrirFactura.uiNumeroFactura, v.RetornoAbrirFactura.uiUltNumeroCancelado });
                Assert.Equal(0u, v.Cancelar());
                Assert.Equal(0, v.ObtenerContadores());
                var c = v.RetornoContadores;
                Assert.Equal(new[] { 3u, 3u, 1u, 0u }, new[] { c.uiUltFacturaAbierta, c.uiUltFacturaAnulada, c.uiUltNCAbierta, c.uiUltNCAnulada });
                Assert.Equal(0u, v.AbrirDNF());
                Assert.Equal(0u, v.TextoNoFiscal("Hola"));
                Assert.Equal(0u, v.TextoNoFiscalEnriquecido("Negrita", true, false, false, true, false, false, 0, "", "", 0));
                Assert.Equal(0u, v.CerrarDNF());
                Assert.Equal(0u, v.AbrirGavetaDinero());
                Assert.Equal(0u, v.AbrirCajonDinero(1));
                Assert.Equal(0u, v.AvanzarLinea());
                Assert.Equal(0u, v.Reset());
                Assert.Equal(0u, v.ReimprimirDocumento("1", "1"));
                // Only the first 29 and the last 11 lines are compared. The cancel and reopen
                // commands between them are not checked.
                string[] enviado = Enviado(d);
                Assert.Equal(new[]
                {
                    "L|&|1", "V|Razon Social: Ana Perez", "V|CI/Rif: V123", "V|" + new string('-', 40), "_",
                    "V|Cafe", "N|1|2,000xBs1,50        |0000000300|1", "V|Promo", "[|0|1,000xBs0,50        |0000000050|1",
                    "V|Pan", "N|1|1,000xBs3,25        |0000000325|0", "O1",
                    "\\|Global              |000000000025|000000000000|000000000000|000000000000",
                    "~|Servicio            |000000000000|000000000010|000000000000|000000000000|000000000000",
                    "\u00c4|T|000000000300", "OT|300", "P|1|Efectivo            |000000000611", "M",
                    "L|&|2", "V|Razon Social: Ana Perez", "V|CI/Rif: V123", "V|Datos del Documento Original:", "V|Numero: 1",
                    "V|Fecha: 01/12/2026", "V|Serial Fiscal: VMX1000001", "V|" + new string('-', 40),
                    "V|Cafe", "R|1|1,000xBs1,50        |0000000150|1", "M",
                }, enviado.Take(29));
                Assert.Equal(new[] { "Q", "Y3", "S", "V|Hola", "V<1B>$Negrita", "T", "V|0", "]|1", "U", "b", "h|1|0|00000001" }, enviado.Skip(enviado.Length - 11));
            }
        }

        [Fact]
        public void SubtotalTDaLaBaseYElImpuestoDeLaTasaA()
        {
            using (new DiarioDePrueba())
            {
                var v = Abierta();
                v.AbrirCF("Ana", "V1", "1", "", "", "", "");
                v.Item("Vino", "1000", "1520", "3", "1");
                Assert.Equal(0u, v.SubtotalT("0"));
                var it = v.RetornoSubtotalIT;
                // Rate 3 is usTasa3 = 3100, that is 31.00%: 1520 × 0.31 = 471.2 gives 471, and the
                // subtotal is 1520 + 471 = 1991.
                Assert.Equal(new[] { 1991.0, 1520.0, 471.0 }, new[] { it.llSubtotal, it.llTotVenta_A, it.llTotAlicuotaA });
            }
        }

        [Theory]
        [InlineData("Item", "1500", "250", "N|1|1,500xBs2,50        |0000000375|1")]
        [InlineData("Item", "500", "7", "N|1|0,500xBs0,07        |0000000003|1")]
        [InlineData("Item", "1700", "251", "N|1|1,700xBs2,51        |0000000426|1")]
        [InlineData("ItemDesc", "1700", "251", "[|1|1,700xBs2,51        |0000000427|1")]
        [InlineData("ItemDev", "1700", "251", "R|1|1,700xBs2,51        |0000000427|1")]
        [InlineData("Item", "1000", "20000000000", "H|1|1,000xBs200000000,00|020000000000|1")]
        [InlineData("ItemDesc", "1000", "20000000000", "`|1|1,000xBs200000000,00|020000000000|1")]
        [InlineData("ItemDev", "1000", "20000000000", "I|1|1,000xBs200000000,00|020000000000|1")]
        public void ElMontoEsCantidadEnMilesimasPorPrecioEnCentimosY12DigitosPasanDe10(string metodo, string cantidad, string precio, string linea)
        {
            using (var d = new DiarioDePrueba())
            {
                var v = Abierta();
                v.AbrirCF("Ana", "V1", "1", "", "", "", "");
                var llamada = typeof(VmaxComClass).GetMethod(metodo);
                // The six arguments must match the parameter list of each reflected method. The
                // sixth, 40, is passed to all three.
                Assert.Equal(0u, llamada.Invoke(v, new object[] { "X", cantidad, precio, "1", "1", 40 }));
                Assert.Equal(linea, Enviado(d).Last());
            }
        }

        [Fact]
        public void ReportesXZYDeMemoriaFiscal()
        {
            using (var d = new DiarioDePrueba())
            {
                var v = Abierta();
                v.AbrirCF("Ana", "V1", "1", "", "", "", "");
                v.Item("Cafe", "2000", "150", "1", "1");
                v.Item("Pan", "1000", "325", "0", "1");
                // The Z report is refused while the invoice opened above is still open. It
                // succeeds after Cerrar.
                Assert.Equal(NAK, v.ReporteZ());
                v.Cerrar();
                Assert.Equal(0u, v.ReporteX());
                Assert.Equal(0u, v.ReporteZ());
                Assert.Equal(0, v.ObtenerReporteMf(""));
                var mf = v.RetornoMF;
                Assert.Equal(new object[] { 1u, 0u, 0u, 1600, 1u, 0u, 2u, "Bs.", "VMX1000001", 300.0 },
                    new object[] { mf.uiUltNumZ, mf.uiTotVenta_G, mf.uiTotalFacturasDiarias, mf.uiAlicuota_G, mf.uiTotalFacturasEmitidas, mf.uiTotalNCDiarias, mf.uiNumDecimales, mf.sAbreviacionMoneda, mf.sSerial, mf.llTasaIGTF });
                Assert.Equal(0, v.ObtenerReporteMf("1"));
                mf = v.RetornoMF;
                // Z 1 totals the Pan line under E (325) and the Cafe line under G (300).
                // ObtenerReporteMf2 gives them in currency units, with IVA 3.00 × 16% = 0.48.
                Assert.Equal(new object[] { 1u, 325u, 300u, 1u }, new object[] { mf.uiUltNumZ, mf.uiTotVenta_E, mf.uiTotVenta_G, mf.uiTotalFacturasDiarias });
                Assert.Equal(0, v.ObtenerReporteMf2("1"));
                var mf2 = v.RetornoMF2;
                Assert.Equal(new object[] { 1u, 3.25, 3.0, 0.48, 16.0, 1u, 1u, "Bs.", "VMX1000001" },
                    new object[] { mf2.uiUltNumZ, mf2.llBiVenta_E, mf2.llBiVenta_G, mf2.llIvaVenta_G, mf2.llAlicuota_G, mf2.uiTotalFacturasEmitidas, mf2.uiTotalFacturasDiarias, mf2.sAbreviacionMoneda, mf2.sSerial });
                Assert.Equal(0u, v.ReporteMfNumZ("1", "1"));
                // Both "01/12/2026" and "15-12-2026" are sent as ddMMyyyy: "W1|01122026|15122026".
                Assert.Equal(0u, v.ReporteMfFecha("01/12/2026", "15-12-2026"));
                // Only Z 1 exists, so a range ending at Z 2 is refused.
                Assert.Equal(NAK, v.ReporteMfNumZ("1", "2"));
                Assert.Equal(0, v.ObtenerReporteMf2(""));
                Assert.Equal(new object[] { 1u, 0.0, 2u, 2u }, new object[] { v.RetornoMF2.uiUltNumZ, v.RetornoMF2.llBiVenta_G, v.RetornoMF2.uiTotalRmf, v.RetornoMF2.uiUltimoRmf });
                Assert.Equal(0, v.ActualizarFw("vmax205.bin"));
                // The numeric overload returns UNKNOWN_ERROR and sends nothing, which is why the
                // expected journal ends with the file-name upload.
                Assert.Equal(UNKNOWN_ERROR, v.ActualizarFw(205));
                // Skip(8) passes AbrirCF's four header lines and the two lines each item sends.
                Assert.Equal(new[] { "Z (NAK)", "M", "X", "Z", "Y1", "Y4|0001", "Y8|0001", "W0|00000001|00000001", "W1|01122026|15122026", "W0|00000001|00000002 (NAK)", "Y6", "\u00be|<1C>|vmax205.bin" },
                    Enviado(d).Skip(8));
            }
        }

        [Fact]
        public void UnaOrdenFallidaConservaLaUltimaRespuestaBuena()
        {
            using (var d = new DiarioDePrueba())
            {
                var v = Abierta();
                v.ReporteZ();
                Assert.Equal(0, v.ObtenerReporteMf("1"));
                Assert.Equal(0u, v.AbrirCF("Ana", "V1", "1", "", "", "", ""));
                Assert.Equal(0u, v.ObtenerEstado());
                // Z 7 does not exist, so the report is refused, journaled as "Y4|0007 (NAK)", and
                // RetornoMF keeps the Z 1 values read just before.
                Assert.Equal(NAK, (uint)v.ObtenerReporteMf("7"));
                Assert.Equal(1u, v.RetornoMF.uiUltNumZ);
                // Opening a second invoice while one is open is refused ("L|&|1 (NAK)"), so
                // uiNumeroFactura stays 1.
                v.AbrirCF("Luis", "V2", "1", "", "", "", "");
                Assert.Equal(1u, v.RetornoAbrirFactura.uiNumeroFactura);
                v.Cancelar();
                v.CerrarPuerto();
                // With the port closed, ObtenerEstado returns 1, but RetornoObtenerEstado still
                // holds the status read earlier.
                Assert.Equal(1u, v.ObtenerEstado());
                Assert.Equal("1", v.RetornoObtenerEstado.sStatusFiscal);
                // Subtotal is the exception its own comment names: it clears both values first.
                Assert.Equal(1u, v.Subtotal());
                Assert.Equal(0.0, v.RetornoSubtotal.llSubtotal);
                Assert.Contains("Y4|0007 (NAK)", Enviado(d));
                Assert.Contains("L|&|1 (NAK)", Enviado(d));
            }
        }
    }
}
