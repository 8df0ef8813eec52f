/*
 * Maps the Impresora printer operations onto native functions imported from BemaFi32.dll, treating
 * a native result of 1 as success. Most operations open the serial port, make their calls, close
 * the port, and keep the native result only when the close also returns 1. The static digit widths
 * set by cargarConfiguracionImpresora drive the DecimalToStringPrint calls for prices, quantities
 * and discounts, so it has to run before any line or closing method. A sale runs through the
 * header (which cancels any open receipt), one call per item, a partial close that may start the
 * closing with a net adjustment, then a final close that records payments and finalizes the
 * receipt.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml.Linq;

namespace Impresora
{
    public class BEMAFI32_2204 : Impresora
    {
        /// <summary>
        /// Integer and decimal digit counts handed to DecimalToStringPrint. They are static, so
        /// every instance shares them, and they stay 0 until cargarConfiguracionImpresora assigns
        /// them; for example, pEnteraMonto 10 and pDecimalMonto 2 are used for every price and
        /// payment amount.
        /// </summary>
        public static int pEnteraMonto;
        public static int pDecimalMonto;
        public static int pEnteraCantidad;
        public static int pDecimalCantidad;
        public static int pEnteraDescuento;
        public static int pDecimalDescuento;
        public static int pEnteraFormPago;
        public static int pDecimalFormPago;
        /// <summary>
        /// Every import below returns an int that the methods of this class compare with 1 to
        /// decide success; the other returned values are not examined here.
        /// </summary>
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ProgramaAlicuota(string Alicuota, int ICMS_ISS);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ProgramaRedondeo();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ProgramaTruncamiento();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ActivaDesactivaReporteZAutomatico(int flag);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ActivaDesactivaCuponAdicional(int flag);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ActivaDesactivaVinculadoComprobanteNoFiscal(int flag);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ActivaDesactivaImpresionBitmapMA(int flag);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_HoraLimiteReporteZ(string Hora);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ProgramaCliche(string Cliche);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AbreComprobanteDeVenta(string RIF, string Nombre);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AbreComprobanteDeVentaEx(string RIF, string Nombre, string Direccion);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_VendeArticulo(string Codigo, string Descripcion, string Alicuota, string TipoCantidad,
            string Cantidad, int CasasDecimales, string ValorUnitario, string TipoDescuento, string Descuento);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AnulaArticuloAnterior();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AnulaCupon();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_CierraCupon(string FormaPago, string IncrementoDescuento, string TipoIncrementoDescuento,
                string ValorIncrementoDescuento, string ValorPago, string Mensaje);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_IniciaCierreCupon(string IncrementoDescuento, string TipoIncrementoDescuento, string ValorIncrementoDescuento);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_IniciaCierreCuponIGTF(string biIGTF);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_EfectuaFormaPago(string FormaPago, string ValorFormaPago);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_FinalizarCierreCupon(string Mensaje);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_DevolucionArticulo(string Codigo, string Descripcion, string Alicuota, string TipoCantidad,
                string Cantidad, int CasasDecimales, string ValorUnit, string TipoDescuento, string ValorDesc);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AbreNotaDeCredito(string Nombre, string NumeroSerie, string RIF, string Dia, string Mes, string Ano,
            string Hora, string Minuto, string Segundo, string COO, string MsjPromocional);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_LecturaX();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_LecturaXSerial();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ReduccionZ(string Fecha, string Hora);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_InformeGerencial(string Texto);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_CierraInformeGerencial();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_FlagFiscalesIII(int Flag);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_InformeTransacciones(string tipo, string Fechaini, string Fechafim, string Opcion);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_RecebimientoNoFiscal(string IndiceTotalizador, string Valor, string FormaPago);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AbreComprobanteNoFiscalVinculado(string FormaPago, string Valor, string NumeroCupon);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ImprimeComprobanteNoFiscalVinculado(string Texto);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_CierraComprobanteNoFiscalVinculado();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Sangria(string Valor);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Provision(string Valor, string FormaPago);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AbreInformeGerencial(string NumInforme);
        /// <summary>
        /// The VBByRefStr imports receive a caller-allocated string that the native side fills in,
        /// so callers pre-size it with spaces (as UltimoZ, SerialImpre and validarTasas do) and
        /// trim the result afterwards.
        /// </summary>
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Agregado([MarshalAs(UnmanagedType.VBByRefStr)] ref string ValorIncrementos);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Cancelamientos([MarshalAs(UnmanagedType.VBByRefStr)] ref string ValorCancelamientos);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_DatosUltimaReduccion([MarshalAs(UnmanagedType.VBByRefStr)] ref string DatosReduccion);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Descuentos([MarshalAs(UnmanagedType.VBByRefStr)] ref string ValorDescuentos);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroCuponesAnulados([MarshalAs(UnmanagedType.VBByRefStr)] ref string NumeroCancelamientos);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_RetornoAlicuotas([MarshalAs(UnmanagedType.VBByRefStr)] ref string Alicuotas);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ClavePublica(string Clave);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ContadorSecuencial(string Retorno);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_VentaBrutaDiaria(string Valor);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_BaudrateProgramado(string Baudrate);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_FlagActivacionAlineamientoIzquierda(string Flag);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_FlagSensores(out int Flag);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ImprimeClavePublica();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroComprobanteFiscal([MarshalAs(UnmanagedType.VBByRefStr)] ref string NumeroComprobante);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroSerieMFD([MarshalAs(UnmanagedType.VBByRefStr)] ref string NumeroSerie);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroSerie([MarshalAs(UnmanagedType.VBByRefStr)] ref string NumeroSerie);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroReducciones([MarshalAs(UnmanagedType.VBByRefStr)] ref string NumeroReducciones);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AccionaGaveta();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Autenticacion();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ProgramaCaracterAutenticacion(string Parametros);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_VerificaEstadoGaveta(out int EstadoGaveta);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AbrePuertaSerial();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_CierraPuertaSerial();
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_RetornoImpresora(ref int ACK, ref int ST1, ref int ST2);
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_VerificaImpresoraPrendida();
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            // The three fields are cut to 41, 18 and 133 characters before anything else; values
            // taken later from a custom XML block are not cut.
            if (cliente.Length > 41)
                cliente = cliente.Substring(0, 41);
            if (rif.Length > 18)
                rif = rif.Substring(0, 18);
            if (direccion.Length > 133)
                direccion = direccion.Substring(0, 133);
            // Closing before opening starts from a known port state. The results of these four
            // calls are overwritten, so none of them affects what the method returns.
            int valor = Bematech_FI_CierraPuertaSerial();
            valor = Bematech_FI_AbrePuertaSerial();
            // Any receipt still open is cancelled before the new one is opened, and the cash
            // drawer is triggered at the same point.
            valor = Bematech_FI_AnulaCupon();
            valor = Bematech_FI_AccionaGaveta();
            // Chequear si es custom
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xmldoc = XDocument.Parse(direccion);
                int i = 1;
                // Lines under I300 are preferred; the I301 lines are read only when I300 yields no
                // linea element at all.
                var lineas = xmldoc.Element("custom").Descendants("I300").Descendants("linea");
                if (lineas.Count() == 0)
                    lineas = xmldoc.Element("custom").Descendants("I301").Descendants("linea");
                // Position decides the target: the first linea replaces cliente, the second rif,
                // the third direccion, the fourth Nfact_profit. Elements past the fourth are
                // ignored, and with fewer than four the remaining parameters keep the values
                // passed in.
                foreach (var item in lineas)
                {
                    if (i == 1)
                        cliente = item.Value;
                    else if (i == 2)
                        rif = item.Value;
                    else if (i == 3)
                        direccion = item.Value;
                    else if (i == 4)
                        Nfact_profit = item.Value;
                    i++;
                }
            }

            // The document number travels inside the address field: direccion "Av 1" with
            // Nfact_profit "123" is sent as "Av 1   Numero: 123". The telefono parameter is not
            // sent.
            valor = Bematech_FI_AbreComprobanteDeVentaEx(rif, cliente, direccion + "   Numero: " + Nfact_profit);
            // If the port close does not return 1 the result becomes 0, so true means both the
            // open call and the close succeeded.
            valor = Bematech_FI_CierraPuertaSerial() == 1 ? valor : 0;
            return (valor == 1);
        }
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }
        public override string Modelo()
        {
            // Calling Modelo has a side effect: whenever the printer answers, a Z reduction with
            // empty date and time is issued, and its result is discarded before "BEMATECH" is
            // returned.
            int valor = Bematech_FI_VerificaImpresoraPrendida();
            if (valor == 1)
            {
                valor=Bematech_FI_ReduccionZ("","");//Reducción Z previne probelmas tipo backup
                return "BEMATECH";
            }
            else
                return "NO BEMATECH";
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }
        public string Modelo3()
        {
            return ("Test");
        }

        public override string Modelo2()
        {
            throw new NotImplementedException();
        }
        public override bool ReporteZ()
        {
            // The Z reduction is attempted only when the printer reports it is on; there is no
            // explicit port open or close around it.
            int valor = Bematech_FI_VerificaImpresoraPrendida();
            if (valor == 1)
            {
                valor = Bematech_FI_ReduccionZ("","");
                return valor == 1;
            }
            else
                return false;
        }
        public override bool ReporteX()
        {
            // Same guard as ReporteZ, issuing an X reading instead.
            int valor = Bematech_FI_VerificaImpresoraPrendida();
            if (valor == 1)
            {
                valor = Bematech_FI_LecturaX();
                return valor == 1;
            }
            else
                return false;
        }

        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string codigoFinal = string.Empty;
            string sDescuento;

            // The widths come from the static fields, so cargarConfiguracionImpresora has to have
            // run first for the formatting to use the configured digit counts.
            string sPrecio = DecimalToStringPrint(precio, BEMAFI32_2204.pEnteraMonto, BEMAFI32_2204.pDecimalMonto);
            string sCantidad = DecimalToStringPrint(cantidad, BEMAFI32_2204.pEnteraCantidad, BEMAFI32_2204.pDecimalCantidad);

            // With no discount the literal "0000" is sent instead of formatting zero.
            if (descuento > 0)
                sDescuento = DecimalToStringPrint(descuento, BEMAFI32_2204.pEnteraDescuento, BEMAFI32_2204.pDecimalDescuento);
            else
                sDescuento = "0000";

            int valor = Bematech_FI_AbrePuertaSerial();

            // The rate is rebuilt as a zero-padded text. For example, "8" becomes "08.00" and "16"
            // becomes "16.00". decimal.Parse and ToString use the current
            // culture, so the separator follows the machine settings.
            tasa = (decimal.Parse(tasa) < 10 ? "0" : "") + decimal.Round(decimal.Parse(tasa), 2).ToString("0.00");
            tasa = tasa.Length < 5 ? tasa + "0" : tasa;

            // Codes longer than 12 characters are trimmed, stripped of inner spaces and then cut
            // to 12; shorter codes are only trimmed and keep inner spaces. For example "ABC DEF
            // GHI JK" (14 characters) becomes "ABCDEFGHIJK" (11).
            if (codigo.Length > 12)
            {
                codigoFinal = codigo.Trim().Replace(" ", "");
                if (codigoFinal.Length > 12)
                    codigoFinal = codigoFinal.Substring(0, 12);
            }
            else
                codigoFinal = codigo.Trim();
            // The description is cut to 29 characters. A rate that parses as zero is sent as "II"
            // instead of "00.00"; the remaining arguments are fixed: "F", 2 decimal places and
            // discount type "%".
            valor = Bematech_FI_VendeArticulo(codigoFinal, (descripcion.Length > 29 ? descripcion.Substring(0, 29) : descripcion), (decimal.Parse(tasa) != 0 ? tasa : "II"), "F", sCantidad, 2, sPrecio, "%", sDescuento);
            // The item result survives only if the port closes with 1.
            valor = Bematech_FI_CierraPuertaSerial() == 1 ? valor : 0;
            return (valor == 1);
        }

        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Both partial-close entry points share the internal routine and pass an empty footer.
            return(CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty));
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return(CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty));
        }
        /// <summary>
        /// Discount and surcharge percentages are netted into one adjustment. Descuento 10 and
        /// recargo 3 start the closing with "D" and 7; descuento 3 and recargo 10 start it with "A"
        /// and 7. When both are equal nothing is sent, valor stays 1 and the method returns true.
        /// The port is neither opened nor closed here.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            
            int valor = 1;
            string desc = string.Empty;

            //'Validar los descuentos globales
            if (descuento > recargo)
            {
                descuento = descuento - recargo;
                desc = DecimalToStringPrint(descuento, BEMAFI32_2204.pEnteraDescuento, BEMAFI32_2204.pDecimalDescuento);
                valor = Bematech_FI_IniciaCierreCupon("D", "%", desc);
            }
            else
            {
                descuento = recargo - descuento;
                if (descuento > 0)
                    desc = DecimalToStringPrint(descuento, BEMAFI32_2204.pEnteraDescuento, BEMAFI32_2204.pDecimalDescuento);
                else
                    desc = "0000";
                // The call is skipped when the surcharge branch has nothing left, which keeps the
                // initial valor of 1.
                if (!desc.Equals("0000"))
                    valor = Bematech_FI_IniciaCierreCupon("A", "%", desc);
            }
            return (valor == 1);
        }

        /// <summary>
        /// Closes the receipt in a single native call with a fixed "Efectivo" payment, a zero "D"
        /// percentage adjustment and a fixed message. It returns the raw int result, or 0 when the
        /// port close fails; none of the parameters reaches the printer.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            int valor = Bematech_FI_AbrePuertaSerial();
            valor = Bematech_FI_CierraCupon("Efectivo", "D", "%", "0000", "00,00", "Gracias, vuelva siempre !!!");
            valor = Bematech_FI_CierraPuertaSerial() == 1 ? valor : 0;
            return (valor);
        }

        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPagado, Dictionary<string, decimal> formPago, decimal pBaseIGTF)
        {
            string sTotal2 = string.Empty;
            string sMontoPago = string.Empty;
            // The closing sequence here is IGTF base, then payments, then finalization, all inside
            // one open port.
            int valor = Bematech_FI_AbrePuertaSerial();
            sTotal2 = DecimalToStringPrint(totalPagado, BEMAFI32_2204.pEnteraMonto, BEMAFI32_2204.pDecimalMonto);
            // Looking up "02" throws KeyNotFoundException if dicformasDePago lacks that key, even
            // when formPago is supplied; the value is used only when formPago is null.
            string pagoDefault = Impresora.dicformasDePago["02"];

            // The IGTF base is always formatted with 12 integer and 2 decimal digits, independent
            // of the static widths.
            valor = Bematech_FI_IniciaCierreCuponIGTF(DecimalToStringPrint(pBaseIGTF, 12, 2));
            if (formPago != null)
            {
                // Payments follow the enumeration of dicformasDePago, so a formPago key absent
                // from that dictionary is never sent, and amounts of zero or less are skipped. For
                // example formPago {"01": 50, "02": 0} produces one payment, for "01".
                foreach (KeyValuePair<string, string> dicformaPagoFDV in Impresora.dicformasDePago)
                {
                    if (formPago.ContainsKey(dicformaPagoFDV.Key))
                    {
                        if (formPago[dicformaPagoFDV.Key] > 0)
                        {
                            sMontoPago = DecimalToStringPrint(formPago[dicformaPagoFDV.Key], BEMAFI32_2204.pEnteraMonto, BEMAFI32_2204.pDecimalMonto);
                            // The printer receives the payment name from dicformasDePago, not the
                            // key. Each call overwrites valor.
                            valor = Bematech_FI_EfectuaFormaPago(dicformaPagoFDV.Value, sMontoPago);
                        }
                    }
                }
            }
            else
                valor = Bematech_FI_EfectuaFormaPago(pagoDefault, sTotal2);
            // The receipt is closed with a fixed closing message whatever the payments returned.
            // The closing result is returned, or 0 when the port does not close.
            valor = Bematech_FI_FinalizarCierreCupon("Gracias , vuelva siempre !!! ");

            valor = Bematech_FI_CierraPuertaSerial() == 1 ? valor : 0;
            return (valor);
        }
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            int valor = Bematech_FI_AbrePuertaSerial();
            // The closing is only finalized here, with the document number in the message; any
            // percentage adjustment is started earlier by CierreDevolucionParcial.
            valor = Bematech_FI_FinalizarCierreCupon("N° Documento: " + num_fac);
            valor = Bematech_FI_CierraPuertaSerial() == 1 ? valor : 0;
            return (valor == 1);
        }
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal pBaseIGTF)
        {
            int valor = Bematech_FI_AbrePuertaSerial();
            // Same as the overload without IGTF, except that the IGTF base is sent before
            // finalizing; only the finalization result and the port close decide the outcome.
            valor = Bematech_FI_IniciaCierreCuponIGTF(DecimalToStringPrint(pBaseIGTF, 12, 2));
            valor = Bematech_FI_FinalizarCierreCupon("N° Documento: " + num_fac);
            valor = Bematech_FI_CierraPuertaSerial() == 1 ? valor : 0;
            return (valor == 1);
        }
        public override bool EncabezadoDevolucion(
            string cliente, string rif, string direccion, string telefono, string Nfact_profit,
            string fechafact, string serial, string Ndevol)
        {
            // Same preparation as the invoice header: reset the port, cancel any open receipt,
            // trigger the drawer.
            int valor = Bematech_FI_CierraPuertaSerial();
            valor = Bematech_FI_AbrePuertaSerial();
            valor = Bematech_FI_AnulaCupon();
            valor = Bematech_FI_AccionaGaveta();
            // Chequear si es custom
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xmldoc = XDocument.Parse(direccion);
                int i = 1;
                var lineas = xmldoc.Element("custom").Descendants("I300").Descendants("linea");
                if (lineas.Count() == 0)
                    lineas = xmldoc.Element("custom").Descendants("I301").Descendants("linea");
                // In this header the third linea replaces Nfact_profit, not the address, and only
                // three positions are read.
                foreach (var item in lineas)
                {
                    if (i == 1)
                        cliente = item.Value;
                    else if (i == 2)
                        rif = item.Value;
                    else if (i == 3)
                        Nfact_profit = item.Value;
                    i++;
                }
            }
            // The invoice date is cut by position: for a dd/mm/yyyy string, characters 0-1, 3-4
            // and 8-9 give day, month and two-digit year, and a shorter string makes Substring
            // throw. The time fields are fixed literals. The port is left open after this call.
            valor = Bematech_FI_AbreNotaDeCredito(cliente, serial.Trim(), rif, fechafact.Substring(0, 2), fechafact.Substring(3, 2), fechafact.Substring(8, 2), "02", "25", "12", Nfact_profit.Trim(), "");
            return (valor == 1);
        }
        public override bool EncabezadoDevolucion(
            string cliente, string rif, string direccion, string telefono, string Nfact_profit,
            string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string codigoFinal = string.Empty;
            int valor;
            string sPrecio = string.Empty;
            string sDescuento = string.Empty;
            string sCantidad = string.Empty;
            // Credit-note items are sent through the same sale-item call as invoice lines, after
            // AbreNotaDeCredito has opened the document.
            sPrecio = DecimalToStringPrint(precio, BEMAFI32_2204.pEnteraMonto, BEMAFI32_2204.pDecimalMonto);
            sCantidad = DecimalToStringPrint(cantidad, BEMAFI32_2204.pEnteraCantidad, BEMAFI32_2204.pDecimalCantidad);
            if (descuento > 0)
                sDescuento = DecimalToStringPrint(descuento, BEMAFI32_2204.pEnteraDescuento, BEMAFI32_2204.pDecimalDescuento);
            else
                sDescuento = "0000";
            valor = Bematech_FI_AbrePuertaSerial();
            tasa = (decimal.Parse(tasa) < 10 ? "0" : "") + decimal.Round(decimal.Parse(tasa), 2).ToString("0.00");
            tasa = tasa.Length < 5 ? tasa + "0" : tasa;
            // Unlike RenglonesFactura, the length test is made after removing spaces, so "AB CD"
            // stays "AB CD" while a code that exceeds 12 characters only with its spaces is only
            // trimmed.
            if (codigo.Trim().Replace(" ", "").Length > 12)
                codigoFinal =
                    codigo.Trim().Replace(" ", "").Substring(0, 12);
            else
                codigoFinal = codigo.Trim();
            valor = Bematech_FI_VendeArticulo(codigoFinal, (descripcion.Length > 29 ? descripcion.Substring(0, 29) : descripcion), (decimal.Parse(tasa) != 0 ? tasa : "II"), "F", sCantidad, 2, sPrecio, "%", sDescuento);
            valor = Bematech_FI_CierraPuertaSerial() == 1 ? valor : 0;
            return (valor == 1);
        }

        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            int valor;
            string prec = string.Empty;
            string canti = string.Empty;
            string coDigoFinal = string.Empty;
            string desc2 = string.Empty;

            // Builds the same price, quantity and discount strings as the item methods, but sends
            // them to the article-return call.
            prec = DecimalToStringPrint(precio, BEMAFI32_2204.pEnteraMonto, BEMAFI32_2204.pDecimalMonto);
            canti = DecimalToStringPrint(cantidad, BEMAFI32_2204.pEnteraCantidad, BEMAFI32_2204.pDecimalCantidad);
            if (descuento > 0)
                desc2 = DecimalToStringPrint(descuento, BEMAFI32_2204.pEnteraDescuento, BEMAFI32_2204.pDecimalDescuento);
            else
                desc2 = "0000";
            valor = Bematech_FI_AbrePuertaSerial();
            // At most the first two characters of the rate are kept; a one-digit rate gets its
            // leading zero below.
            tasa = tasa.Length > 2 ? tasa.Substring(0, 2) : tasa;
            if (codigo.Trim().Replace(" ", "").Length > 12)
                coDigoFinal = codigo.Trim().Replace(" ", "").Substring(0, 12);
            else
                coDigoFinal = codigo.Trim();
            // The rate reaches the printer with "00" appended and no separator: "16.00" becomes
            // "16" and then "1600", while "8" becomes "0800".
            valor = Bematech_FI_DevolucionArticulo(coDigoFinal, (descripcion.Length > 29 ? descripcion.Substring(0, 29) : descripcion), (tasa.Length == 2 ? tasa.Trim() + "00" : "0" + tasa.Trim() + "00"), "F", canti, 2, prec, "%", desc2);
            valor = Bematech_FI_CierraPuertaSerial() == 1 ? valor : 0;

            return valor == 1;
        }
        public override bool LimpiaBuffer()
        {
            throw new NotImplementedException();
        }
        public override bool AnularFactura()
        {
            // Cancels the current receipt without opening or closing the serial port.
            return((Bematech_FI_AnulaCupon() == 1));
        }
        public override bool PermiteDescRenglon()
        {
            return true;
        }
        public override bool PermiteDescGlobal()
        {
            return true;
        }
        public override bool CapacidadDevuelveRparcial()
        {
            return true;
        }
        public override bool AbreDocumentoNOFiscal()
        {
            // Opens management report "01"; the method reports true whatever the native call
            // returns, and RenglonDocumentoNOFiscal likewise prints each line through
            // InformeGerencial.
            int valor = Bematech_FI_AbreInformeGerencial("01");
            return true; // abre_doc_nofiscal
        }
        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            int valor = Bematech_FI_InformeGerencial(linea); //ImprimeLinea_nofiscal
            return true;
        }
        public override bool CierreDocumentoNOFiscal(string linea)
        {
            throw new NotImplementedException();
        }
        public override string UltimoZ()
        {
            int valor;
            string aux = string.Empty;
            // The 4-space buffer gives the native call room to write the counter; Trim removes any
            // unused padding. The native result codes are not checked, so a failed read returns an
            // empty string.
            aux = aux.PadLeft(4, ' ');
            valor = Bematech_FI_AbrePuertaSerial();
            valor = Bematech_FI_NumeroReducciones(ref aux);
            valor = Bematech_FI_CierraPuertaSerial();
            return aux.Trim();
        }
        public override string UltimaFactura()
        {
            int valor;
            string aux = string.Empty;
            // Same pattern with a 6-character buffer for the fiscal receipt number.
            aux = aux.PadLeft(6, ' ');
            valor = Bematech_FI_AbrePuertaSerial();
            valor = Bematech_FI_NumeroComprobanteFiscal(ref aux);
            valor = Bematech_FI_CierraPuertaSerial();
            return aux.Trim();
        }
        public override string UltimaNC()
        {
            int valor;
            string aux = string.Empty;
            aux = aux.PadLeft(6, ' ');
            valor = Bematech_FI_AbrePuertaSerial();
            valor = Bematech_FI_NumeroComprobanteFiscal(ref aux);
            valor = Bematech_FI_CierraPuertaSerial();
            return aux.Trim();
        }
        public override string SerialImpre()
        {
            int valor;
            string aux = string.Empty;
            // A 15-character buffer holds the serial number; a failed read again yields an empty
            // string after Trim.
            aux = aux.PadLeft(15, ' ');
            valor = Bematech_FI_AbrePuertaSerial();
            valor = Bematech_FI_NumeroSerie(ref aux);
            valor = Bematech_FI_CierraPuertaSerial();
            return aux.Trim();
        }

        public override bool ProbarConexion()
        {
            try
            {
                // Port reset followed by a power check; on success the port is left open. Only
                // ObjectDisposedException is caught, so any other exception reaches the caller.
                int valor = Bematech_FI_CierraPuertaSerial();
                valor = Bematech_FI_AbrePuertaSerial();
                valor = Bematech_FI_VerificaImpresoraPrendida();
                return valor == 1;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        public override bool AbrirGaveta()
        {
            // Triggers the drawer directly, without opening or closing the port.
            return (Bematech_FI_AccionaGaveta() == 1);
        }
        public override bool RenglonesComentario(string linea)
        {
            throw new NotImplementedException();
        }

        public override bool ManejaComentario()
        {
            return false;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno,
            string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            int valor = 1;
            string desc = string.Empty;
            //'Validar los descuentos globales
            if (descuento > recargo)
            {
                descuento = descuento - recargo;
                desc = DecimalToStringPrint(descuento, BEMAFI32_2204.pEnteraDescuento, BEMAFI32_2204.pDecimalDescuento);
                valor = Bematech_FI_IniciaCierreCupon("D", "%", desc);
            }
            else
            {
                descuento = recargo - descuento;
                if (descuento > 0)
                    desc = DecimalToStringPrint(descuento, BEMAFI32_2204.pEnteraDescuento, BEMAFI32_2204.pDecimalDescuento);
                else
                    desc = "0000";
                if (!desc.Equals("0000"))
                    valor = Bematech_FI_IniciaCierreCupon("A", "%", desc);
            }//'validar el Cambio Descuento - Recargo
            return (valor == 1);
        }
        public override bool ErrorEstatus()
        {
            // Each key is a bit mask tested against the sensor flag; bits without an entry are
            // ignored.
            Dictionary<byte, string> errores = new Dictionary<byte, string> {
                {0x01, "Cabeza levantada"}, {0x04, "Sin papel"}, {0x40, "Tecla PAPER presionada"}, {0x80, "Jumper en intervención técnica"}
            };

            int valor;
            
            // The native return code is not checked; only the filled flag is examined.
            Bematech_FI_FlagSensores(out valor);

            StringBuilder info = new StringBuilder();
            // Each set bit contributes its text wrapped in spaces: a flag of 0x05 yields " Cabeza
            // levantada  Sin papel ". Any text at all raises ErrorStatusException, so the method
            // only ever returns true.
            errores.Where(a => (a.Key & valor) != 0).Select(a => a.Value).ToList().ForEach(a => info.Append(" " + a + " "));

            if(info.Length > 0)
                throw new ErrorStatusException(info.ToString());

            return true;
        }
        public override short TipoComentarioRenglon()
        {
            return 3; //Comentario final
        }
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            return true;
        }
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            return true;
        }
        public override bool ReimprimeFactura()
        {
            return false;
        }
        public override bool ReimprimeNotaDeCredito()
        {
            return false;
        }
        public override bool Permite100x100DescRenglon()
        {
            return false;
        }

        public override int DecimalesCantidad()
        {
            return 3;
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override string TotalFactEnCurso()
        {
            return string.Empty;
        }

        public override void cargarConfiguracionImpresora()
        {
            // These widths feed every DecimalToStringPrint call in this class: amounts 10+2
            // digits, quantities 5+3, discounts 2+2.
            BEMAFI32_2204.pEnteraMonto = 10;
            BEMAFI32_2204.pDecimalMonto = 2;
            BEMAFI32_2204.pEnteraCantidad = 5;
            BEMAFI32_2204.pDecimalCantidad = 3;
            BEMAFI32_2204.pEnteraDescuento = 2;
            BEMAFI32_2204.pDecimalDescuento = 2;

        }

        public override bool manejaIGTF()
        {
            return true;
        }

        public override string validarTasas(Dictionary<string, decimal> pTasasImpuestos)
        {
            // The 79-space buffer is filled by the native rate query; trailing null characters are
            // removed before splitting.
            string alicuotasImpFiscal = new string(' ', 79);
            string[] arrayImpFiscal = new string[] { };
            string G_StrTemp;
            string R_StrTemp;
            string A_StrTemp;
            string I_StrTemp;
            string mensaje = string.Empty;

            int respuestaImpFiscal = BemaFI32.Bematech_FI_RetornoAlicuotas(ref alicuotasImpFiscal);
            // The split yields at most four parts, assigned in order to the G, R, A and II rates.
            // A reply with fewer than four comma-separated parts makes the indexing below throw
            // IndexOutOfRangeException.
            arrayImpFiscal = alicuotasImpFiscal.TrimEnd('\0').Split(new string[] { "," }, 4, StringSplitOptions.None);
            G_StrTemp = arrayImpFiscal[0];
            R_StrTemp = arrayImpFiscal[1];
            A_StrTemp = arrayImpFiscal[2];
            I_StrTemp = arrayImpFiscal[3];

            // Each configured rate is formatted with 2 integer and 2 decimal digits and compared
            // as text with the printer's value, so formatting has to match exactly. The first
            // mismatch returns its message; keys other than G, R, A and II are not checked here.
            foreach (KeyValuePair<string, decimal> kVTasaFD in pTasasImpuestos)
            {
                string tmpValor = DecimalToStringPrint(kVTasaFD.Value, 2, 2);
                if (kVTasaFD.Key.Equals("G"))
                    if (!tmpValor.Equals(G_StrTemp))
                        return mensaje = "La tasa General de la impresora no coincide con el valor configurado en el sistema.";
                if (kVTasaFD.Key.Equals("R"))
                    if (!tmpValor.Equals(R_StrTemp))
                        return mensaje = "La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.";
                if (kVTasaFD.Key.Equals("A"))
                    if (!tmpValor.Equals(A_StrTemp))
                        return mensaje = "La tasa Adicional para bienes de consumo de la impresora no coincide con el valor configurado en el sistema.";
                if (kVTasaFD.Key.Equals("II"))
                    if (!tmpValor.Equals(I_StrTemp))
                        return mensaje = "IGTF para pago en moneda internacional de la impresora no coincide con el valor configurado en el sistema.";
            }
            // When every compared rate matches, the result of the base class check is returned.
            return base.validarTasas(pTasasImpuestos);
        }
    }

}
