/*
 * Controls a receipt printer through P/Invoke calls into the native BemaFi32.dll, implementing the
 * overrides of the Impresora base class. The header methods cancel any receipt left open and start
 * a new sales receipt or credit note. The line methods then sell or return one item each. The
 * partial-close methods apply one net discount or surcharge, and the final-close methods pay and
 * print the footer. Amounts go to the DLL as digit strings with implied decimals. The counter
 * readers pass space-filled strings for the DLL to write into.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Text;
using System.Linq;
using System.Collections.Generic;
using System.Xml.Linq;

namespace Impresora
{
    public class BemaFI32 : Impresora
    {
        /// <summary>
        /// Each import calls the DLL export of the same name. Methods in this class treat an int
        /// result of 1 as success, and every call that opens the serial port has its result
        /// discarded.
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
        public static extern int Bematech_FI_VendeArticulo(string Codigo, string Descripcion, string Alicuota, string TipoCantidad, string Cantidad, int CasasDecimales, string ValorUnitario, string TipoDescuento, string Descuento);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AnulaArticuloAnterior();

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AnulaCupon();

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_CierraCupon(string FormaPago, string IncrementoDescuento, string TipoIncrementoDescuento, string ValorIncrementoDescuento, string ValorPago, string Mensaje);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_IniciaCierreCupon(string IncrementoDescuento, string TipoIncrementoDescuento, string ValorIncrementoDescuento);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_EfectuaFormaPago(string FormaPago, string ValorFormaPago);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_FinalizarCierreCupon(string Mensaje);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_DevolucionArticulo(string Codigo, string Descripcion, string Alicuota, string TipoCantidad, string Cantidad, int CasasDecimales, string ValorUnit, string TipoDescuento, string ValorDesc);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_AbreNotaDeCredito(string Nombre, string NumeroSerie, string RIF, string Dia, string Mes, string Ano, string Hora, string Minuto, string Segundo, string COO, string MsjPromocional);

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
        /// VBByRefStr imports take a string by reference that the DLL writes its answer into. The
        /// counter readers in this class pre-fill it with spaces and trim it afterwards.
        /// </summary>
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Agregado([MarshalAs(UnmanagedType.VBByRefStr)] ref String ValorIncrementos);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Cancelamientos([MarshalAs(UnmanagedType.VBByRefStr)] ref String ValorCancelamientos);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_DatosUltimaReduccion([MarshalAs(UnmanagedType.VBByRefStr)] ref String DatosReduccion);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_Descuentos([MarshalAs(UnmanagedType.VBByRefStr)] ref String ValorDescuentos);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroCuponesAnulados([MarshalAs(UnmanagedType.VBByRefStr)] ref String NumeroCancelamientos);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_RetornoAlicuotas([MarshalAs(UnmanagedType.VBByRefStr)] ref String Alicuotas);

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

        /// <summary>
        /// Returns the sensor bits through the out parameter, and ErrorEstatus masks them against
        /// its message table.
        /// </summary>
        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_FlagSensores(out int Flag);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_ImprimeClavePublica();

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroComprobanteFiscal([MarshalAs(UnmanagedType.VBByRefStr)] ref String NumeroComprobante);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroSerieMFD([MarshalAs(UnmanagedType.VBByRefStr)] ref String NumeroSerie);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroSerie([MarshalAs(UnmanagedType.VBByRefStr)] ref String NumeroSerie);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_NumeroReducciones([MarshalAs(UnmanagedType.VBByRefStr)] ref String NumeroReducciones);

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
        public static extern int Bematech_FI_RetornoImpresora(ref Int32 ACK, ref Int32 ST1, ref Int32 ST2);

        [DllImport("BemaFi32.dll")]
        public static extern int Bematech_FI_VerificaImpresoraPrendida();

        public BemaFI32()
            : base()
        {

        }


        /// <summary>
        /// Resets the printer state before opening a sales receipt. The port is closed and
        /// reopened, any receipt still open is cancelled, and the cash drawer is opened. Returns
        /// true only when opening the receipt returned 1 and the final port close also returned 1.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {


            // The limits are 41 characters for the name, 18 for the tax id and 133 for the
            // address. Values taken later from a custom XML block are not cut. The XML itself is
            // parsed from the already cut address, so the whole block must fit in 133 characters.
            if (cliente.Length > 41) cliente = cliente.Substring(0, 41);
            if (rif.Length > 18) rif = rif.Substring(0, 18);
            if (direccion.Length > 133) direccion = direccion.Substring(0, 133);
            int resp = Bematech_FI_CierraPuertaSerial();
            resp = Bematech_FI_AbrePuertaSerial();
            // Cancelling first clears a receipt left open by an earlier call. Its result is
            // overwritten, so having nothing to cancel does not stop the header.
            resp = Bematech_FI_AnulaCupon();
            resp = Bematech_FI_AccionaGaveta();

            // An address containing <custom>, matched without regard to case, is parsed as XML
            // whose fields replace the header arguments. XDocument.Parse throws on text that is
            // not well formed. The root element must be named custom, or Element returns null and
            // the next lookup throws.
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                var xpath = XDocument.Parse(direccion);

                var i = 1;
                var linea = xpath.Element("custom").Descendants("I300").Descendants("linea");
                // Lines under I300 are preferred, and lines under I301 are read only when I300
                // yields none.
                if (linea.Count() == 0) linea = xpath.Element("custom").Descendants("I301").Descendants("linea");

                // The first four linea values fill, in order, the name, tax id, address and
                // document number. Extra lines are ignored, and with fewer lines the remaining
                // fields keep their passed values.
                foreach (var item in linea)
                {
                    if (i == 1) cliente = item.Value;
                    else if (i == 2) rif = item.Value;
                    else if (i == 3) direccion = item.Value;
                    else if (i == 4) Nfact_profit = item.Value;

                    i++;
                }
            }

            // The document number is appended to the address text. For example, address "ABC" and
            // number "123" print as "ABC   Numero: 123".
            resp = Bematech_FI_AbreComprobanteDeVentaEx(rif, cliente, direccion + "   Numero: " + Nfact_profit);
            resp = Bematech_FI_CierraPuertaSerial() == 1 ? resp : 0;

            return resp == 1;
        }

        /// <summary>
        /// Reports success without sending anything to the printer.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        /*Retorna un string identificador de la marca de la impresora*/
        public override string Modelo()
        {
            // The brand string is returned only when the power check answers 1. Any other answer
            // yields the "NO" label, and the port is not opened for this check.
            int resp = Bematech_FI_VerificaImpresoraPrendida();
            if (resp == 1)
            {
                return "BEMATECH";
            }
            else
                return "NO BEMATECH";
        }

        /// <summary>
        /// Returns a fixed string without contacting the printer.
        /// </summary>
        public string Modelo3()
        {
            return "Test";
            
        }

        /*Reporte Z de cierre de caja-Retorna un true si fue exitosa la operacion y false en caso contrario*/
        public override bool ReporteZ()
        {
            // True means that the printer answered the power check and took the Z report.
            int resp = Bematech_FI_VerificaImpresoraPrendida();
            if (resp == 1)
            {
                resp = Bematech_FI_ReduccionZ("", "");
                return resp == 1;
            }
            else
                return false;



        }

        /*Reporte X-Retorna un true si fue exitosa la operacion y false en caso contrario*/
        public override bool ReporteX()
        {
            // As with ReporteZ, true reflects the power check and the X report result.
            int resp = Bematech_FI_VerificaImpresoraPrendida();
            if (resp == 1)
            {
                resp = Bematech_FI_LecturaX();
                return resp == 1;
            }
            else
                return false;
        }

        //Datos a imprimir: descripcion,precio,cantidad,taza de itbis,codigo del producto,descuento  
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo,
            decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            // Formats one sale line and sends it. Price, quantity and discount become digit
            // strings with implied decimals, and the rate becomes two-decimal text. Code and
            // description are cut to the printer's limits.
            int result = 0, decim = 0; string ent = string.Empty, dec = string.Empty, cantString = string.Empty;
            int resp; string precioString = string.Empty, descuentoString = string.Empty, cantidadString = string.Empty;

            /*conviertiendo el precio en string */
            decim = (int)Decimal.Truncate(precio);
            // The price keeps two decimals by truncation, not rounding. 12.345 gives whole part 12
            // and cents 34, so the string is "1234". 5.5 gives "0550" and 123.45 gives "12345",
            // because {0:00} pads to two digits but never cuts longer values.
            result = (int)Decimal.Truncate((
                precio - decim) * 100);
            precioString = string.Format("{0:00}", decim);
            precioString = precioString + string.Format("{0:00}", result);

            /*Convirtiendo la cantidad en string*/
            decim = (int)Decimal.Truncate(cantidad);
            // Quantity keeps three decimals the same way. 1.5 gives "01" plus "500", making
            // "01500", and 0.0015 truncates to "00001".
            result = (int)Decimal.Truncate((
                cantidad - decim) * 1000);
            cantidadString = string.Format("{0:00}", decim);
            cantidadString = cantidadString + string.Format("{0:000}", result);



            // The discount is a percentage with two implied decimals, so 10 becomes "1000" and 2.5
            // becomes "0250". Zero or a negative value sends "0000".
            if (descuento > 0)
            {
                decim = (int)Decimal.Truncate(descuento);
                result = (int)Decimal.Truncate((
                    descuento - decim) * 100);
                descuentoString = string.Format("{0:00}", decim);
                descuentoString = descuentoString + string.Format("{0:00}", result);
            }
            else
                descuentoString = "0000";


            resp = Bematech_FI_AbrePuertaSerial();

            // The tax rate is sent with a leading zero below 10 and two decimals. For example
            // "8" becomes "08.00" and "16" becomes "16.00". A rate that parses to zero is sent as
            // "II" instead.
            tasa = (decimal.Parse(tasa) < 10 ? "0" : "") + decimal.Round(decimal.Parse(tasa), 2).ToString("0.00");
            tasa = tasa.Length < 5 ? tasa + "0" : tasa;


            // A code longer than 12 characters has every space removed and is then cut to 12. For
            // example, "ABC 123 456 789" becomes "ABC123456789". Codes of 12 or fewer characters
            // are only trimmed, so their inner spaces survive.
            if (codigo.Length > 12)
            {
                var codPadding = codigo.Trim().Replace(" ", "");

                if ((codPadding).Length > 12)
                {

                    codPadding = codPadding.Substring(0, 12);
                }

                // The description is cut to 29 characters. Both branches send identical arguments
                // except for the code.
                resp = Bematech_FI_VendeArticulo(codPadding, (descripcion.Length > 29 ? descripcion.Substring(0, 29) : descripcion), (decimal.Parse(tasa) != 0 ? tasa : "II"), "F", cantidadString, 2, precioString, "%", descuentoString);
            }
            else
            {
                resp = Bematech_FI_VendeArticulo(codigo.Trim(), (descripcion.Length > 29 ? descripcion.Substring(0, 29) : descripcion), (decimal.Parse(tasa) != 0 ? tasa : "II"), "F", cantidadString, 2, precioString, "%", descuentoString);
            }

            // The line counts as sold only when the printer took it and the port closed.
            resp = Bematech_FI_CierraPuertaSerial() == 1 ? resp : 0;
            if (resp == 1)
            {
                return true;

            }
            else
                return false;

        }
        /// <summary>
        /// Delegates to the shared closing step with an empty footer message, exactly like
        /// CierreFacturaParcial.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }
        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Starts closing the receipt with one net percentage adjustment, so only the difference
        /// between discount and surcharge is sent. Unlike the line methods it does not open or
        /// close the serial port. Only the result of starting the close decides the return value.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo,string MensajeFooter)
        {
            int result;
            int dec = 0; int  ent = 0; string decString = string.Empty;string entString = string.Empty;
            // Discount 10 with surcharge 2.5 sends "D" with "0750". Discount 3 with surcharge 5
            // sends "A" with "0200". Equal values fall to the surcharge branch and send "A" with
            // "0000".
            if (descuento > recargo)
            {
                descuento = descuento - recargo;
                ent = (int)Decimal.Truncate(descuento);
                dec = (int)Decimal.Truncate((descuento - ent) * 100);
                decString = string.Format("{0:00}", ent);
                decString = decString + string.Format("{0:00}", dec);
                result = Bematech_FI_IniciaCierreCupon("D", "%", decString);
            }
            else
            {
                descuento = recargo - descuento;
                // In this branch the surcharge is at least the discount, so the difference is
                // never negative. It is zero only when the two are equal.
                if (descuento > 0)
                {
                    ent = (int)Decimal.Truncate(descuento);
                    dec = (int)Decimal.Truncate((descuento - ent) * 100);
                    decString = string.Format("{0:00}", ent);
                    decString = decString + string.Format("{0:00}", dec);
                }
                else
                    decString = "0000";

                result = Bematech_FI_IniciaCierreCupon("A", "%", decString);

            }
            if (result == 1)
            {
                return true;

            }
            else
                return false;


        }
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            var resp = Bematech_FI_AbrePuertaSerial();
            // The receipt is closed as a cash payment with no further discount. The fixed closing
            // message is printed at the foot. The return value is the raw DLL code from closing
            // the receipt, not a bool, or 0 when the port does not close.
            resp = Bematech_FI_CierraCupon("Efectivo", "D", "%", "0000", "00,00", "Gracias, vuelva siempre !!!");
            // A port close that does not return 1 turns even a successful cash close into 0.
            resp = Bematech_FI_CierraPuertaSerial() == 1 ? resp : 0;
            return resp;
        }

        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {

            // Finishes the close that IniciaCierreCupon began, printing the document number as the
            // closing message. The serial port is not touched here.
            int resp = Bematech_FI_FinalizarCierreCupon("N° Documento: " + num_fac);
            if (resp == 1)
            {
                return true;

            }
            else
                return false;
        }

        /// <summary>
        /// Opens a credit note after the same reset as EncabezadoFactura: the port is closed and
        /// reopened, any open receipt is cancelled and the drawer is opened.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            var resp = Bematech_FI_CierraPuertaSerial();
            resp = Bematech_FI_AbrePuertaSerial();
            resp = Bematech_FI_AnulaCupon();
            resp = Bematech_FI_AccionaGaveta();
            // On this path the custom XML maps only three lines: name, tax id and the original
            // document number. A fourth line is ignored, and no field is cut to length anywhere in
            // this method.
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                var xpath = XDocument.Parse(direccion);

                var i = 1;
                var linea = xpath.Element("custom").Descendants("I300").Descendants("linea");
                if (linea.Count() == 0) linea = xpath.Element("custom").Descendants("I301").Descendants("linea");

                foreach (var item in linea)
                {
                    if (i == 1) cliente = item.Value;
                    else if (i == 2) rif = item.Value;
                    else if (i == 3) Nfact_profit = item.Value;

                    i++;
                }
            }


            // The invoice date is sliced by position. Characters 0-1 become the day, 3-4 the month
            // and 8-9 the year, so a dd/mm/yyyy string yields a two-digit year. A string shorter
            // than ten characters throws ArgumentOutOfRangeException. The hour, minute and second
            // are fixed literals.
            resp = Bematech_FI_AbreNotaDeCredito(cliente, serial.Trim(), rif, fechafact.Substring(0, 2),
                fechafact.Substring(3, 2), fechafact.Substring(8, 2), "02", "25", "12", Nfact_profit.Trim(), "");

            // Success depends only on opening the credit note, since no port close follows here.
            if (resp == 1)
            {
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Reports success without sending anything to the printer.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo,
            decimal descuento, Dictionary<string, string> ComandoAux)
        {

            // Sends a returned item through the same sale call as RenglonesFactura, with identical
            // price, quantity, discount and rate formatting. The result is true only when that
            // call and the port close both return 1.
            int result = 0, decim = 0; string ent = string.Empty, dec = string.Empty, cantString = string.Empty;
            int resp; string precioString = string.Empty, descuentoString = string.Empty, cantidadString = string.Empty;

            /*conviertiendo el precio en string */
            decim = (int)Decimal.Truncate(precio);
            result = (int)Decimal.Truncate((
                precio - decim) * 100);
            precioString = string.Format("{0:00}", decim);
            precioString = precioString + string.Format("{0:00}", result);


            /*Convirtiendo la cantidad en string*/
            decim = (int)Decimal.Truncate(cantidad);
            result = (int)Decimal.Truncate((
                cantidad - decim) * 1000);
            cantidadString = string.Format("{0:00}", decim);
            cantidadString = cantidadString + string.Format("{0:000}", result);



            if (descuento > 0)
            {
                decim = (int)Decimal.Truncate(descuento);
                result = (int)Decimal.Truncate((
                    descuento - decim) * 100);
                descuentoString = string.Format("{0:00}", decim);
                descuentoString = descuentoString + string.Format("{0:00}", result);
            }
            else
                descuentoString = "0000";


            resp = Bematech_FI_AbrePuertaSerial();
            resp = Bematech_FI_AbrePuertaSerial();
            tasa = (decimal.Parse(tasa) < 10 ? "0" : "") + decimal.Round(decimal.Parse(tasa), 2).ToString("0.00");
            tasa = tasa.Length < 5 ? tasa + "0" : tasa;

            // Spaces are removed before the length test, unlike RenglonesFactura. A code still
            // longer than 12 characters after removal is stripped and cut to 12. Anything shorter
            // is only trimmed and keeps its inner spaces.
            if (codigo.Trim().Replace(" ", "").Length > 12) codigo = codigo.Trim().Replace(" ", "").Substring(0, 12); else codigo = codigo.Trim();

            resp = Bematech_FI_VendeArticulo(codigo, (descripcion.Length > 29 ? descripcion.Substring(0, 29) : descripcion), (decimal.Parse(tasa) != 0 ? tasa : "II"), "F", cantidadString, 2, precioString, "%", descuentoString);


            resp = Bematech_FI_CierraPuertaSerial() == 1 ? resp : 0;
            if (resp == 1)
            {
                return true;

            }
            else
                return false;



        }

        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {

            // Returns one item through the dedicated return call. Price, quantity and discount use
            // the same implied-decimal strings as the sale lines, but the rate is built
            // differently. The result is true only when the return call and the port close both
            // return 1.
            int result;
            int decim = 0; int ent = 0; string decString = string.Empty;string entString = string.Empty; string descString = string.Empty;
            /*Convirtiendo el precio en string*/
            ent = (int)Decimal.Truncate(precio);
            decim = (int)Decimal.Truncate((precio - ent) * 100);
            decString = string.Format("{0:00}", ent);
            decString = decString + string.Format("{0:00}", decim);

            /*Convirtiendo la cantidad en string*/
            ent = (int)Decimal.Truncate(cantidad);
            decim = (int)Decimal.Truncate(
                (cantidad - ent) * 1000);
            entString = string.Format("{0:00}", ent);
            entString = entString + string.Format("{0:000}", decim);


            if (descuento > 0)
            {
                ent = (int)Decimal.Truncate(descuento);
                decim = (int)Decimal.Truncate((
                    descuento - ent) * 100);
                descString = string.Format("{0:00}", ent);
                descString = descString + string.Format("{0:00}", decim);
            }
            else
                descString = "0000";

            result = Bematech_FI_AbrePuertaSerial();
            /*Preparando la alicuota para el envio*/
            tasa = tasa.Length > 2 ? tasa.Substring(0, 2) : tasa;

            string codigo2 = string.Empty;
            // Codes follow the same strip-then-cut rule as RenglonesDevolucion.
            if (codigo.Trim().Replace(" ", "").Length > 12) codigo2 = codigo.Trim().Replace(" ", "").Substring(0, 12); else codigo2 = codigo.Trim();
            // The rate keeps at most its first two characters and gets "00" appended, with a
            // leading zero when one character remains. "16" sends "1600", "8" sends "0800", and
            // "12.5" is cut to "12" and sends "1200". There is no dot, no rounding and no "II"
            // substitute here.
            result = Bematech_FI_DevolucionArticulo(codigo2, (descripcion.Length > 29 ? descripcion.Substring(0, 29) : descripcion), tasa.Length == 2 ? tasa.Trim() + "00" : "0" + tasa.Trim() + "00", "F", entString, 2, decString, "%", descString);

            result = Bematech_FI_CierraPuertaSerial() == 1 ? result : 0;

            if (result == 1)
            {
                return true;

            }
            else
                return false;


        }



        /*Anula la factura en curso*/
        public override bool AnularFactura()
        {

            // Cancels the current receipt without the port open and close used by the line
            // methods. True means the DLL returned 1.
            int resp = Bematech_FI_AnulaCupon();
            if (resp == 1)
                return true;
            else
                return false;

        }

        /// <summary>
        /// These capability answers declare support for per-line discounts, a global discount and
        /// partial returns.
        /// </summary>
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
            // Opens managerial report "01" and returns true whatever the DLL answers.
            // RenglonDocumentoNOFiscal below likewise prints each line and reports success
            // regardless.
            int resp = Bematech_FI_AbreInformeGerencial("01");
            return true;
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            int resp = Bematech_FI_InformeGerencial(linea);
            return true;
        }

        public override string UltimoZ()
        {
            int resp;

            // The string is pre-filled with four spaces so the by-reference buffer has room for
            // the reduction count. Trimming removes the padding. If the DLL writes nothing, the
            // caller gets an empty string, since no result code is checked.
            var ultimoZ = string.Empty;
            ultimoZ = ultimoZ.PadLeft(4, ' ');

            resp = Bematech_FI_AbrePuertaSerial();

            resp = Bematech_FI_NumeroReducciones(ref ultimoZ);

            resp = Bematech_FI_CierraPuertaSerial();

            return ultimoZ.Trim();
        }

        public override string UltimaFactura()
        {
            int resp;

            var UltimaFactura = string.Empty;
            // Six spaces are reserved for the fiscal receipt number the DLL writes back.
            UltimaFactura = UltimaFactura.PadLeft(6, ' ');

            resp = Bematech_FI_AbrePuertaSerial();

            resp = Bematech_FI_NumeroComprobanteFiscal(ref UltimaFactura);

            resp = Bematech_FI_CierraPuertaSerial();

            return UltimaFactura.Trim();
        }

        public override string UltimaNC()
        {
            int resp;

            var UltimaFactura = string.Empty;
            UltimaFactura = UltimaFactura.PadLeft(6, ' ');

            resp = Bematech_FI_AbrePuertaSerial();

            // Reads the same receipt-number counter as UltimaFactura, so both methods return the
            // same value when called in turn.
            resp = Bematech_FI_NumeroComprobanteFiscal(ref UltimaFactura);

            resp = Bematech_FI_CierraPuertaSerial();

            return UltimaFactura.Trim();
        }

        public override string SerialImpre()
        {
            int resp;

            var serial = string.Empty;
            // Fifteen spaces are reserved for the serial number the DLL writes back.
            serial = serial.PadLeft(15, ' ');

            resp = Bematech_FI_AbrePuertaSerial();
            resp = Bematech_FI_NumeroSerie(ref serial);
            resp = Bematech_FI_CierraPuertaSerial();

            return serial.Trim();
        }

        public override bool ProbarConexion()
        {
            try
            {
                // The port is closed and reopened before the power check, and true means that
                // check returned 1. Only ObjectDisposedException becomes false. Other exceptions,
                // such as DllNotFoundException when the library is absent, reach the caller.
                int resp = Bematech_FI_CierraPuertaSerial();
                resp = Bematech_FI_AbrePuertaSerial();
                resp = Bematech_FI_VerificaImpresoraPrendida();
                return resp == 1;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }
        /*Si la impresora permite recargo global, devuelve un true*/
        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        # region COMANDOS PARA OPERACIONES DE GAVETA
        /*Abre la gaveta*/
        public override bool AbrirGaveta()
        {
            // True only when the DLL answers 1, and the port is not opened first.
            return Bematech_FI_AccionaGaveta() == 1;
        }

        #endregion
        #region COMANDOS PARA COMENTARIOS
        /*Retorna si la impresora maneja comentarios renglones*/
        public override bool ManejaComentario()
        {
            // This printer declares no support for line comments, and ManejaComentarioFinal below
            // declares none for a final comment.
            return false;
        }
        /*Retorna si la impresora maneja comentario al final de la factura*/
        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        #region devuelve parcial
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            // Uses the same net-percentage logic as CierreFacturaParcialInterno and likewise
            // leaves the port alone. For example, discount 5 with surcharge 0 sends "D" with
            // "0500", ready for CierreDevolucion to finish.
            int result;
            int dec = 0; int ent = 0; string decString = string.Empty;string entString = string.Empty;
            if (descuento > recargo)
            {
                descuento = descuento - recargo;
                ent = (int)Decimal.Truncate(descuento);
                dec = (int)Decimal.Truncate((descuento - ent) * 100);
                decString = string.Format("{0:00}", ent);
                decString = decString + string.Format("{0:00}", dec);
                result = Bematech_FI_IniciaCierreCupon("D", "%", decString);
            }
            else
            {
                descuento = recargo - descuento;
                if (descuento > 0)
                {
                    ent = (int)Decimal.Truncate(descuento);
                    dec = (int)Decimal.Truncate((descuento - ent) * 100);
                    decString = string.Format("{0:00}", ent);
                    decString = decString + string.Format("{0:00}", dec);
                }
                else
                    decString = "0000";

                result = Bematech_FI_IniciaCierreCupon("A", "%", decString);

            }
            if (result == 1)
            {
                return true;

            }
            else
                return false;

        }
        #endregion

        #endregion

        public override short TipoComentarioRenglon()
        {
            return 3;
        }

        public override bool ErrorEstatus()
        {
            // Maps each sensor bit to a message. Any bit set in the printer's flag that matches
            // the table raises ErrorStatusException instead of returning false.
            var estatus = new Dictionary<byte, string>
        {
            { 0x01, "Cabeza levantada" },
            { 0x04, "Sin papel"},
            { 0x40, "Tecla PAPER presionada"},
            { 0x80, "Jumper en intervención técnica" }
        };

            int valor;
            Bematech_FI_FlagSensores(out valor);

            var info = new StringBuilder();

            // A flag of 0x05 sets bits 0x01 and 0x04, so the message reads " Cabeza levantada  Sin
            // papel ", with each text wrapped in spaces. Bits missing from the table, such as
            // 0x02, add nothing.
            estatus.Where(a => ((a.Key & valor) != 0)).Select(a => a.Value).ToList().ForEach(a => info.Append(" " + a + " "));
            if (info.Length > 0) throw new ErrorStatusException(info.ToString());

            return true;
        }


        #region METODOS DE COMVIERSION
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // Reports success without reprinting. ReimprimeFactura and ReimprimeNotaDeCredito
            // below declare reprinting unsupported.
            return true;

        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            return true;
        }
        /*Retorna si la impresora maneja el reimprimir facturas*/
        public override bool ReimprimeFactura()
        {
            return false;
        }

        /*Retorna si la impresora maneja el reimprimir nota de credito*/
        public override bool ReimprimeNotaDeCredito()
        {
            return false;
        }
        /*Retorna si la impresora maneja el descuento 100x100 por rnglon*/
        public override bool Permite100x100DescRenglon()
        {
            return false;
        }
        /*Retorna la cantidad de decimles permitidos para cantidadesd en los renglones*/
        public override int DecimalesCantidad()
        {
            // Three quantity decimals, matching the three-digit fraction the line methods build
            // from the quantity.
            return 3;
        }
        #endregion


        public override string TotalFactEnCurso()
        {
            return "";
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            throw new NotImplementedException();
        }

        public override bool LimpiaBuffer()
        {
            throw new NotImplementedException();
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override string Modelo2()
        {
            throw new NotImplementedException();
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override bool RenglonesComentario(string linea)
        {
            throw new NotImplementedException();
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno,
            string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }
    }
}
