using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using System.Threading;
using System.Globalization;
using ImpresoraFiscalSS;
using System.Collections.Generic;

namespace Impresora
{
    /// <summary>
    /// Clase para impresora pnp220
    /// </summary>
    public class MivolixPF220_2209 : Impresora
    {
        #region Atributos
        /// <summary>
        /// Longitud para impresora PF220_2209
        /// </summary>
        public static int nLongitudEncabezado;
        public static int nLongitudRenglones;
        public static int nLongitudCierreFinal;
        public static int nLongitudDevuelveRenglon;
        public static int nLongitudRenglonesComentario;
        public static int nLongitudCorteRenglonesComentario;
        public static int nLongitudCierreFinalPiePagina;

        /// <summary>
        /// Holds the reply of the last DLL call made by a method, and devolverTasa also uses it as
        /// its result buffer.
        /// </summary>
        public string lcadena;
        /// <summary>
        /// True only when the last port open in the constructor answered "OK". The earlier close
        /// result is always overwritten.
        /// </summary>
        public bool port_status;
        #endregion

        #region Funciones Dll Pnp220
        [DllImport("pnpdll.dll")]
        public static extern string PFAbreNF();
        [DllImport("pnpdll.dll")]
        public static extern string PFabrefiscal(string Razon, string RIF);
        [DllImport("pnpdll.dll")]
        public static extern string PFtotal();
        [DllImport("pnpdll.dll")]
        public static extern string PFrepz();
        [DllImport("pnpdll.dll")]
        public static extern string PFrepx();
        [DllImport("pnpdll.dll")]
        public static extern string PFrenglon(string Descripcion, string cantidad, string monto, string iva);
        [DllImport("pnpdll.dll")]
        public static extern string PFabrepuerto(string numero);
        [DllImport("pnpdll.dll")]
        public static extern string PFcierrapuerto();
        [DllImport("pnpdll.dll")]
        public static extern string PFDisplay950(string edlinea);
        [DllImport("pnpdll.dll")]
        public static extern string PFLineaNF(string edlinea);
        [DllImport("pnpdll.dll")]
        public static extern string PFCierraNF();
        [DllImport("pnpdll.dll")]
        public static extern string PFDescuento(string edbarra, string monto);
        [DllImport("pnpdll.dll")]
        public static extern string PFCortar();
        [DllImport("pnpdll.dll")]
        public static extern string PFTfiscal(string edlinea);
        [DllImport("pnpdll.dll")]
        public static extern string PFparcial();
        [DllImport("pnpdll.dll")]
        public static extern string PFSerial();
        [DllImport("pnpdll.dll")]
        public static extern string PFtoteconomico();
        [DllImport("pnpdll.dll")]
        public static extern string PFCancelaDoc(string edlinea, string monto);
        [DllImport("pnpdll.dll")]
        public static extern string PFGaveta();
        [DllImport("pnpdll.dll")]
        public static extern string PFDevolucion(string razon, string rif, string comp, string maqui, string fecha, string hora);
        [DllImport("pnpdll.dll")]
        public static extern string PFSlipON();
        /// <summary>
        /// Funcion de la dll, apaga el slip de la impresora
        /// </summary>
        [DllImport("pnpdll.dll")]
        public static extern string PFSLIPOFF();
        /// <summary>
        /// Funcion de la dll, retorna el estatus de la impresora
        /// </summary>
        [DllImport("pnpdll.dll")]
        public static extern string PFestatus(string edlinea);
        [DllImport("pnpdll.dll")]
        public static extern string PFreset();
        [DllImport("pnpdll.dll")]
        public static extern string PFendoso(string campo1, string campo2, string campo3, string tipoendoso);
        [DllImport("pnpdll.dll")]
        public static extern string PFvalida675(string campo1, string campo2, string campo3, string campo4);
        [DllImport("pnpdll.dll")]
        public static extern string PFCheque2(string mon, string ben, string fec, string c1, string c2, string c3, string c4, string campo1, string campo2);
        [DllImport("pnpdll.dll")]
        public static extern string PFcambiofecha(string edfecha, string edhora);
        [DllImport("pnpdll.dll")]
        public static extern string PFcambiatasa(string t1, string t2, string t3);
        [DllImport("pnpdll.dll")]
        public static extern string PFBarra(string edbarra);
        [DllImport("pnpdll.dll")]
        public static extern string PFVoltea();
        [DllImport("pnpdll.dll")]
        public static extern string PFLeereloj();
        [DllImport("pnpdll.dll")]
        public static extern string PFrepMemNF(string desf, string hasf, string modmem);
        [DllImport("pnpdll.dll")]
        public static extern string PFRepMemoriaNumero(string desn, string hasn, string modmem);
        [DllImport("pnpdll.dll")]
        public static extern string PFCambtipoContrib(string tip);
        /// <summary>
        /// Funcion de la dll, retorna buffer de la impresora
        /// </summary>
        [DllImport("pnpdll.dll")]
        public static extern string PFultimo();
        [DllImport("pnpdll.dll")]
        public static extern string PFTipoImp(string modelo);
        [DllImport("pnpdll.dll")]
        public static extern string PFPago(string descripcion, string monto);
        /// <summary>
        /// Envía un comando a la impresora.
        /// </summary>
        /// <param name="comando">comando adelantado por el fabricante</param>
        [DllImport("pnpdll.dll")]
        public static extern string PFComando(string comando);
        #endregion

        /// <summary>
        /// This second driver is used only by DevuelveRenglon. Every other printing path goes
        /// through the pnpdll functions.
        /// </summary>
        public static ImpresoraFiscalSS.Class1 Mi_enlace = new ImpresoraFiscalSS.Class1();

        /// <summary>
        /// Constructor de la clase
        /// </summary>
        public MivolixPF220_2209()
        {
            port_status = false;
            // The port is closed before it is opened, so a port left open by an earlier instance
            // does not block the new open. A failed close does not affect port_status.
            port_status = (PFcierrapuerto() == "OK") ? true : false;
            port_status = (PFabrepuerto("1") == "OK") ? true : false;
        }

        /// <summary>
        /// Constructor de la clase
        /// </summary>
        public MivolixPF220_2209(string puerto)
        {
            port_status = false;
            port_status = (PFcierrapuerto() == "OK") ? true : false;
            // Strips a three-character prefix from the port name, so "COM3" becomes "3". The name
            // must be at least three characters long or Substring throws.
            port_status = (PFabrepuerto(puerto.Substring(3, puerto.Length - 3)) == "OK") ? true : false;
        }


        /// <summary>
        /// Funcion que retorna la tasa en el formato de la impresora.
        /// </summary>
        public string devolverTasa(string tasa)
        {
            decimal x;
            // When tasa does not parse, nothing is assigned and the method returns whatever
            // lcadena already held.
            if (decimal.TryParse(tasa, out x))
            {
                // Writes the rate as two integer digits followed by "00". For example "16" becomes
                // "16" + "00" = "1600", and "8" becomes "0800".
                lcadena = x.ToString("00") + replicate("0", 2);
            }
            return lcadena;
        }


        /// <summary>
        /// Funcion que copia cadena sobre si misma
        /// </summary>
        /// <param name="cadena"></param>
        /// <param name="cantidad"></param>
        private string replicate(string cadena, int cantidad)
        {
            // Doubles the string cantidad - 1 times, so the length grows as 2^(cantidad-1). With
            // ("0", 2) the result is "00". With cantidad 3 the result is four characters, not
            // three.
            for (int i = 1; i < cantidad; i++)
            {
                cadena = cadena + cadena;
            }
            return cadena;
        }

        /// <summary>
        /// Formats an amount with exactly `decimales` fractional digits and "." as the separator,
        /// whatever the current culture. Rounding is away from zero, so 12.345 at 2 decimals gives
        /// "12.35". Because the integer part uses "#", values below 1 have no leading zero: 0.5 at
        /// 3 decimals gives ".500".
        /// </summary>
        public static string devolverCatidadEnString(decimal valor,
                                                            int decimales)
        {
            // A new CultureInfo built from the LCID is writable, while CurrentCulture may be
            // read-only. That is why the separator can be changed here.
            System.Globalization.CultureInfo cultureInfo = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.LCID);
            cultureInfo.NumberFormat.NumberDecimalSeparator = ".";
            string valorAux = "{0:#." + new String('0', decimales) + "}";
            valorAux = String.Format(cultureInfo, valorAux, Math.Round(valor, decimales, MidpointRounding.AwayFromZero));
            return valorAux;
        }

        /// <summary>
        /// Sends the complement of the percentage as integer digits followed by six fixed decimal
        /// digits. A 15% discount becomes 85 and is sent as "85000000". A 12.5% discount becomes
        /// 87.5 and is sent as "87500000".
        /// </summary>
        public string devolverDescuentoString(decimal valor)
        {
            int enterosDescuento = 0;
            int decimalesDescuento = 0;
            valor = 100 - valor;
            // Rounding to 6 places first keeps the ×1000000 truncation below from losing a digit
            // to representation noise in longer fractions.
            valor = Math.Round(valor, 6);
            enterosDescuento = (int)Decimal.Truncate(valor);
            decimalesDescuento = (int)Decimal.Truncate((valor - enterosDescuento) * 1000000);
            string cadenaDescuento = enterosDescuento.ToString();
            cadenaDescuento += String.Format("{0:000000}", decimalesDescuento);
            return cadenaDescuento;
        }


        /// <summary>
        /// Funcion que retorna la descripcion del modelo.
        /// </summary>
        public override string Modelo()
        {
            return "Pnp PF220";
        }

        /// <summary>
        /// Permite la abrir la factura
        /// </summary>
        /// <param name="cliente">nombre del cliente</param>
        /// <param name="rif">cedula o rif del cliente</param>
        /// <param name="direccion">direccion del cliente</param>
        /// <param name="telefono">telefono del cliente</param>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            // The header name is cut to nLongitudEncabezado and the RIF to 12 characters. Values
            // taken from the custom XML below replace them afterwards and are not truncated.
            if (cliente.Length > nLongitudEncabezado) cliente = cliente.Substring(0, nLongitudEncabezado);
            if (rif.Length > 12) rif = rif.Substring(0, 12);

            // When the address carries a <custom> XML block, the first custom/I500/linea becomes
            // the client name and the second becomes the RIF. Any further lines are ignored. Parse
            // throws if the block is not well-formed XML.
            if (direccion.ToLower().Contains("<custom>".ToLower()) == true)
            {
                XDocument doc = XDocument.Parse(direccion);
                int linea = 1;
                IEnumerable<XElement> elements = doc.Element("custom").Descendants("I500").Descendants("linea");
                foreach (var line in elements)
                {
                    if (linea == 1)
                        cliente = line.Value;
                    else if (linea == 2)
                        rif = line.Value;
                    linea = linea + 1;
                }
            }

           // Success means only that the DLL answered exactly "OK".
           return (PFabrefiscal(cliente, rif) == "OK");
        }

        /// <summary>
        /// Permite la abrir la factura
        /// </summary>
        /// <param name="cliente">nombre del cliente</param>
        /// <param name="rif">cedula o rif del cliente</param>
        /// <param name="direccion">direccion del cliente</param>
        /// <param name="telefono">telefono del cliente</param>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            // This overload prints nothing and always reports success.
            return true;
        }

        /// <summary>
        /// Permite la abrir una devolucion
        /// </summary>
        /// <param name="cliente">nombre del cliente</param>
        /// <param name="rif">cedula o rif del cliente</param>
        /// <param name="direccion">direccion del cliente</param>
        /// <param name="telefono">telefono del cliente</param>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit,
                                    string fechafact, string serial, string Ndevol)
        {
            if (cliente.Length > nLongitudEncabezado) cliente = cliente.Substring(0, nLongitudEncabezado);
            if (rif.Length > 12) rif = rif.Substring(0, 12);
           
            // Takes the first six characters and then characters 8-9. With a "dd/MM/yyyy..."
            // layout this keeps day, month and the two-digit year. fechafact must be at least 10
            // characters long.
            string fecha = fechafact.Substring(0, 6) + fechafact.Substring(8, 2);
            string hora = string.Empty;            
            // Everything after position 10 is treated as the time. When more than 5 characters
            // follow, the last 5 are dropped, which leaves only the leading part of the time.
            int tamano = fechafact.TrimEnd().Length - 10;

            if (tamano > 5)
                hora = fechafact.Substring(10, fechafact.TrimEnd().Length - 15);
            else
                hora = fechafact.Substring(10, fechafact.TrimEnd().Length - 10);

            // Same custom XML override as in the invoice header: the first line sets the client
            // name and the second sets the RIF.
            if (direccion.ToLower().Contains("<custom>".ToLower()) == true)
				{
					XDocument doc = XDocument.Parse(direccion);
					int linea = 1;
					IEnumerable<XElement> elements = doc.Element("custom").Descendants("I500").Descendants("linea");
					foreach (var line in elements)
					{
						if (linea == 1)
							cliente = line.Value;
						else if (linea == 2)
							rif = line.Value;
						linea = linea + 1;
					}
				}

           // Every field is trimmed before it is sent. Nfact_profit is passed as the affected
           // invoice number and serial as the machine serial.
           return (PFDevolucion(cliente.Trim(), rif.Trim(), Nfact_profit.Trim(), serial.Trim(), fecha.Trim(), hora.Trim()) == "OK");
        }

        /// <summary>
        /// Permite la abrir la factura
        /// </summary>
        /// <param name="cliente">nombre del cliente</param>
        /// <param name="rif">cedula o rif del cliente</param>
        /// <param name="direccion">direccion del cliente</param>
        /// <param name="telefono">telefono del cliente</param>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, 
                                             string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            // This overload prints nothing and always reports success.
            return true;
        }

        /// <summary>
        /// Funcion que imprime el reporte Z
        /// </summary>
        public override bool ReporteZ()
        {
            return (PFrepz() == "OK");
        }

        /// <summary>
        /// Funcion que imprime el reporte X
        /// </summary>
        public override bool ReporteX()
        {
            return (PFrepx() == "OK");
        }

        /// <summary>
        /// Funcion que imprime los renglones de la factura.
        /// </summary>
        /// <param name="tasa">ImpuestosItems(j).GetCodigoISLR(cConexion.StringConn). Codigo de iva </param>
        /// <param name="cantidad">Renglon.Cantidad.Value. Cantidad del producto a vender</param>
        /// <param name="precio">Renglon.Precio + MontoImpuesto. Precio a vender sumado el monto del impuesto</param>
        /// <param name="descripcion">Renglon.GetCodigoItemMaestro(cConexion.StringConn). Descripcion del producto </param>
        /// <param name="codigo"> Renglon.Armario. Codigo del producto </param>
        /// <param name="descuento">renglon.Descuento. Descuento a realizar</param>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            // The DLL replies are stored but not checked, so this method always returns true even
            // if the printer rejected the line.
            lcadena = string.Empty;
            // Descriptions longer than nLongitudRenglones are cut to that length. Quantity is sent
            // with 3 decimals and price with 2.
            if (descripcion.Length <= nLongitudRenglones)
                lcadena = PFrenglon(descripcion, devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio, 2), 2), devolverTasa(tasa));
            else
                lcadena = PFrenglon(descripcion.Substring(0, nLongitudRenglones), devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio, 2), 2), devolverTasa(tasa));
            // A discount is printed as a second line named "Descuento" with the same quantity
            // negated and the discount amount as its price, under the same tax rate as the item.
            if (descuento != 0)
                lcadena = PFrenglon("Descuento", "-" + devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(montoDescuento, 2), 2), devolverTasa(tasa));
            return true;
        }
        /// <summary>
        /// Funcion que imprime los renglones de la devolucion.
        /// </summary>
        /// <param name="tasa">ImpuestosItems(j).GetCodigoISLR(cConexion.StringConn). Codigo de iva </param>
        /// <param name="cantidad">Renglon.Cantidad.Value. Cantidad del producto a vender</param>
        /// <param name="precio">Renglon.Precio + MontoImpuesto. Precio a vender sumado el monto del impuesto</param>
        /// <param name="descripcion">Renglon.GetCodigoItemMaestro(cConexion.StringConn). Descripcion del producto </param>
        /// <param name="codigo"> Renglon.Armario. Codigo del producto </param>
        /// <param name="descuento">renglon.Descuento. Descuento a realizar</param>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            // The return line prints the same way as an invoice line, and its replies are not
            // checked either.
            lcadena = string.Empty;
            if (descripcion.Length <= nLongitudRenglones)
                lcadena = PFrenglon(descripcion, devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio, 2), 2), devolverTasa(tasa));
            else
                lcadena = PFrenglon(descripcion.Substring(0, nLongitudRenglones), devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio, 2), 2), devolverTasa(tasa));
            // Here the discount line's price is the descuento percentage applied to the price,
            // rounded to 2 decimals.
            if (descuento != 0)
                lcadena = PFrenglon("Descuento", "-" + devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio * descuento / 100, 2), 2), devolverTasa(tasa));
            return true;
        }

        /// <summary>
        /// Funcion que imprime los descuentos y cargos para pagos parciales.
        /// </summary>
        /// <param name="descuento">mci_descuentos. Descuento General </param>
        /// <param name="recargo">mci_cargos. Recargo </param>
        /// <param name="montoDdescuento">Math.Round(((TextBox)formaPago.Controls["mdb_monToPag"]).Tag.ObjetoANumero() * mci_descuentos.Tag.ObjetoANumero())/100. 
        /// Calculo del monto de descuento a realizar</param>
        /// <param name="montoRecargo">Math.Round(((TextBox)formaPago.Controls["mdb_monToPag"]).Tag.ObjetoANumero() * mci_cargos.Tag.ObjetoANumero())/100. 
        /// Calculo del monto de recargo a realizar</param>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Recargo and the monetary amounts are not used; only a non-zero percentage discount
            // is printed.
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Funcion que imprime los descuentos y cargos para pagos parciales.
        /// </summary>
        /// <param name="descuento">mci_descuentos. Descuento General </param>
        /// <param name="recargo">mci_cargos. Recargo </param>
        /// <param name="montoDdescuento">Math.Round(((TextBox)formaPago.Controls["mdb_monToPag"]).Tag.ObjetoANumero() * mci_descuentos.Tag.ObjetoANumero())/100. 
        /// Calculo del monto de descuento a realizar</param>
        /// <param name="montoRecargo">Math.Round(((TextBox)formaPago.Controls["mdb_monToPag"]).Tag.ObjetoANumero() * mci_cargos.Tag.ObjetoANumero())/100. 
        /// Calculo del monto de recargo a realizar</param>
        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Funcion que imprime los descuentos y cargos para pagos parciales.
        /// </summary>
        /// <param name="descuento">mci_descuentos. Descuento General </param>
        /// <param name="recargo">mci_cargos. Recargo </param>
        /// <param name="montoDdescuento">Math.Round(((TextBox)formaPago.Controls["mdb_monToPag"]).Tag.ObjetoANumero() * mci_descuentos.Tag.ObjetoANumero())/100. 
        /// Calculo del monto de descuento a realizar</param>
        ///  <param name="MensajeFooter">Mensaje que sera impreso en los comentarios de la forma de comentario.</param>
        /// <param name="montoRecargo">Math.Round(((TextBox)formaPago.Controls["mdb_monToPag"]).Tag.ObjetoANumero() * mci_cargos.Tag.ObjetoANumero())/100. 
        /// Calculo del monto de recargo a realizar</param>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)        
        {           
            // Only the percentage is sent, as its complement (see devolverDescuentoString). A zero
            // discount sends nothing.
            if (descuento != 0)
            {
                string a = PFDescuento("Descuento Glob.", devolverDescuentoString(descuento));
            }
            return true;
        }


        /// <summary>
        /// Funcion que imprime los datos finales de la factura
        /// </summary>
        /// <param name="tipo">Tipo de documento 
        ///0 = Cierre de Factura
        ///1 = Pagos Parciales
        ///2 = Nota de Entrega
        ///3 = Abono a cuenta
        /// </param>
        /// <param name="telef">telefono del cliente</param>
        /// <param name="direc">direccion del cliente</param>
        /// <param name="vendedor">vendedor que realizo la venta</param>
        /// <param name="turno">turno del punto de venta</param>
        /// <param name="num_fac">numero de la factura de profit</param>
        /// <param name="caja">punto de venta</param>
        /// <param name="cajero">usuario que realizo la venta</param>
        /// <param name="Vueltos">monto a devolver por el cambio</param>
        /// <param name="formPago">Pagos realizados</param>
        public override int CierreFacturaFinal(int tipo,
                                                string telef,
                                                string direc,
                                                string vendedor,
                                                string turno,
                                                string num_fac,
                                                string caja,
                                                string sucursal,
                                                string cajero,
                                                string totalItems,
                                                string vuelto,
                                                decimal totalPag,
                                                Dictionary<string, decimal> formPago)
        {
            // Null or empty fields become "", and each is cut to its printable width. vendedor,
            // turno, caja, sucursal, cajero and totalItems are normalized but never printed here.
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > nLongitudCierreFinal) vendedor = vendedor.Substring(0, nLongitudCierreFinal);
            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > nLongitudCierreFinal) turno = turno.Substring(0, nLongitudCierreFinal);
            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > nLongitudCierreFinalPiePagina) num_fac = num_fac.Substring(0, nLongitudCierreFinalPiePagina);
            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > nLongitudCierreFinal) caja = caja.Substring(0, nLongitudCierreFinal);
            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > nLongitudCierreFinal) sucursal = sucursal.Substring(0, nLongitudCierreFinal);
            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > nLongitudCierreFinal) cajero = cajero.Substring(0, nLongitudCierreFinal);
            // The label is added before truncation, so the label itself counts toward the
            // 50-character footer width.
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;
            if (telef.Length > nLongitudCierreFinalPiePagina) telef = telef.Substring(0, nLongitudCierreFinalPiePagina);
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion: " + direc;
            if (direc.Length > nLongitudCierreFinalPiePagina) direc = direc.Substring(0, nLongitudCierreFinalPiePagina);
            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > nLongitudCierreFinal) totalItems = totalItems.Substring(0, nLongitudCierreFinal);
            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            if (vuelto.Length > nLongitudCierreFinalPiePagina) vuelto = vuelto.Substring(0, nLongitudCierreFinalPiePagina);
            lcadena = string.Empty;
            // Footer lines go out before PFtotal, because PFtotal closes the fiscal document.
            // Lines sent after it would not belong to this invoice.
            lcadena = PFTfiscal(num_fac);
            lcadena = PFTfiscal(direc);
            lcadena = PFTfiscal(telef);
            lcadena = PFTfiscal(vuelto);
            lcadena = PFtotal();
            // Always returns 1, whatever the DLL answered.
            return 1;
        }

        /// <summary>
        /// Funcion que imprime los datos finales de la factura
        /// </summary>
        /// <param name="tipo">Tipo de documento 
        ///0 = Cierre de Factura
        ///1 = Pagos Parciales
        ///2 = Nota de Entrega
        ///3 = Abono a cuenta
        /// </param>
        /// <param name="telef">telefono del cliente</param>
        /// <param name="direc">direccion del cliente</param>
        /// <param name="vendedor">vendedor que realizo la venta</param>
        /// <param name="turno">turno del punto de venta</param>
        /// <param name="num_fac">numero de la factura de profit</param>
        /// <param name="caja">punto de venta</param>
        /// <param name="cajero">usuario que realizo la venta</param>
        /// <param name="Vueltos">monto a devolver por el cambio</param>
        /// <param name="formPago">Pagos realizados</param>
        public override int CierreFacturaFinal(int tipo,
                                                string telef,
                                                string direc,
                                                string vendedor,
                                                string turno,
                                                string num_fac,
                                                string caja,
                                                string sucursal,
                                                string cajero,
                                                string totalItems,
                                                string vuelto,
                                                decimal totalPag,
                                                Dictionary<string, decimal> formPago,
                                                decimal pBaseIGTF)
        {
            string lcomando;
            string lauxBaseIGTF = string.Empty;
            // The IGTF base is formatted by DecimalToStringPrint, and its leading zeros are
            // removed before it goes into the "E|B|" command.
            lauxBaseIGTF = DecimalToStringPrint(pBaseIGTF, 18,2).TrimStart(new char[] { '0' });
            lcomando = "E|B|" + lauxBaseIGTF;
            // The tax base command is sent before any payment or footer line, while the document
            // is still open.
            PFComando(lcomando);
            if (formPago != null)
            {
                string valorFormaPago;                
                // Payments print in the order of Impresora.dicformasDePago. Each line shows that
                // dictionary's label followed by the amount. Only forms present in formPago with
                // an amount above zero are printed.
                foreach (KeyValuePair<string, string> variable in Impresora.dicformasDePago)
                {
                    if (formPago.ContainsKey(variable.Key))
                    {
                        if (formPago[variable.Key] > 0)
                        {
                            valorFormaPago = devolverCatidadEnString(formPago[variable.Key], 2);
                            PFTfiscal(variable.Value + " " + valorFormaPago);                            
                        }
                    }
                }
            }
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > nLongitudCierreFinal) vendedor = vendedor.Substring(0, nLongitudCierreFinal);
            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > nLongitudCierreFinal) turno = turno.Substring(0, nLongitudCierreFinal);
            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > nLongitudCierreFinalPiePagina) num_fac = num_fac.Substring(0, nLongitudCierreFinalPiePagina);
            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > nLongitudCierreFinal) caja = caja.Substring(0, nLongitudCierreFinal);
            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > nLongitudCierreFinal) sucursal = sucursal.Substring(0, nLongitudCierreFinal);
            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > nLongitudCierreFinal) cajero = cajero.Substring(0, nLongitudCierreFinal);
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;
            if (telef.Length > nLongitudCierreFinalPiePagina) telef = telef.Substring(0, nLongitudCierreFinalPiePagina);
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion: " + direc;
            if (direc.Length > nLongitudCierreFinalPiePagina) direc = direc.Substring(0, nLongitudCierreFinalPiePagina);
            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > nLongitudCierreFinal) totalItems = totalItems.Substring(0, nLongitudCierreFinal);
            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            // Unlike the overload without IGTF, the change line here is cut to
            // nLongitudCierreFinal (20) rather than the footer width.
            if (vuelto.Length > nLongitudCierreFinal) vuelto = vuelto.Substring(0, nLongitudCierreFinal);
            lcadena = string.Empty;
            lcadena = PFTfiscal(num_fac);
            lcadena = PFTfiscal(direc);
            lcadena = PFTfiscal(telef);
            lcadena = PFTfiscal(vuelto);
            // Closes the document, which is why it stays last. The reply is not checked and the
            // method returns 1.
            lcadena = PFtotal();
            return 1;
        }

        /// <summary>
        /// Funcion que imprime los datos finales de la factura
        /// </summary>
        /// <param name="tipo">Tipo de documento 
        ///0 = Cierre de Devolucion
        ///1 = Pagos Parciales
        ///2 = Nota de Entrega
        ///3 = Abono a cuenta
        /// </param>
        /// <param name="telef">telefono del cliente</param>
        /// <param name="direc">direccion del cliente</param>
        /// <param name="vendedor">vendedor que realizo la venta</param>
        /// <param name="turno">turno del punto de venta</param>
        /// <param name="num_fac">numero de la factura de profit</param>
        /// <param name="caja">punto de venta</param>
        /// <param name="cajero">usuario que realizo la venta</param>
        /// <param name="Vueltos">monto a devolver por el cambio</param>
        public override bool CierreDevolucion(int tipo,
                                                string telef,
                                                string direc,
                                                string vendedor,
                                                string turno,
                                                string num_fac,
                                                string caja,
                                                string sucursal,
                                                string cajero,
                                                string totalItems,
                                                string vuelto)
        {
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > nLongitudCierreFinal) vendedor = vendedor.Substring(0, nLongitudCierreFinal);
            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > nLongitudCierreFinal) turno = turno.Substring(0, nLongitudCierreFinal);
            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > nLongitudCierreFinal) num_fac = num_fac.Substring(0, nLongitudCierreFinal);
            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > nLongitudCierreFinal) caja = caja.Substring(0, nLongitudCierreFinal);
            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > nLongitudCierreFinal) sucursal = sucursal.Substring(0, nLongitudCierreFinal);
            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > nLongitudCierreFinal) cajero = cajero.Substring(0, nLongitudCierreFinal);
            // No separator follows the label, so "Telefono" is joined directly to the number. All
            // footer fields here are cut to 20 characters, labels included.
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono" + telef;
            if (telef.Length > nLongitudCierreFinal) telef = telef.Substring(0, nLongitudCierreFinal);
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion" + direc;
            if (direc.Length > nLongitudCierreFinal) direc = direc.Substring(0, nLongitudCierreFinal);
            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > nLongitudCierreFinal) totalItems = totalItems.Substring(0, nLongitudCierreFinal);
            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            if (vuelto.Length > nLongitudCierreFinal) vuelto = vuelto.Substring(0, nLongitudCierreFinal);
            lcadena = string.Empty;
            // Prints address, phone and document number, in that order, before closing.
            lcadena = PFTfiscal(direc);
            lcadena = PFTfiscal(telef);
            lcadena = PFTfiscal(num_fac);
            lcadena = PFtotal();
            // The result reflects only the closing call. Failures on footer lines are not
            // reported.
            return (lcadena == "OK");
        }

        /// <summary>
        /// Funcion que imprime los datos finales de la factura
        /// </summary>
        /// <param name="tipo">Tipo de documento 
        ///0 = Cierre de Devolucion
        ///1 = Pagos Parciales
        ///2 = Nota de Entrega
        ///3 = Abono a cuenta
        /// </param>
        /// <param name="telef">telefono del cliente</param>
        /// <param name="direc">direccion del cliente</param>
        /// <param name="vendedor">vendedor que realizo la venta</param>
        /// <param name="turno">turno del punto de venta</param>
        /// <param name="num_fac">numero de la factura de profit</param>
        /// <param name="caja">punto de venta</param>
        /// <param name="cajero">usuario que realizo la venta</param>
        /// <param name="Vueltos">monto a devolver por el cambio</param>
        public override bool CierreDevolucion(int tipo,
                                                string telef,
                                                string direc,
                                                string vendedor,
                                                string turno,
                                                string num_fac,
                                                string caja,
                                                string sucursal,
                                                string cajero,
                                                string totalItems,
                                                string vuelto,
                                                decimal biIGTF)
        {
            string lcomando;
            string lauxBaseIGTF = string.Empty;
            // The IGTF base is sent before the footer and the close, in the same way as on
            // invoices.
            lauxBaseIGTF = DecimalToStringPrint(biIGTF, 18,2).TrimStart(new char[] {'0'});
            lcomando = "E|B|" + lauxBaseIGTF;
            PFComando(lcomando);
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > nLongitudCierreFinal) vendedor = vendedor.Substring(0, nLongitudCierreFinal);
            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > nLongitudCierreFinal) turno = turno.Substring(0, nLongitudCierreFinal);
            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > nLongitudCierreFinalPiePagina) num_fac = num_fac.Substring(0, nLongitudCierreFinalPiePagina);
            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > nLongitudCierreFinal) caja = caja.Substring(0, nLongitudCierreFinal);
            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > nLongitudCierreFinal) sucursal = sucursal.Substring(0, nLongitudCierreFinal);
            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > nLongitudCierreFinal) cajero = cajero.Substring(0, nLongitudCierreFinal);
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono" + telef;
            if (telef.Length > nLongitudCierreFinalPiePagina) telef = telef.Substring(0, nLongitudCierreFinalPiePagina);
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion" + direc;
            if (direc.Length > nLongitudCierreFinalPiePagina) direc = direc.Substring(0, nLongitudCierreFinalPiePagina);
            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > nLongitudCierreFinal) totalItems = totalItems.Substring(0, nLongitudCierreFinal);
            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            // Unlike the overload without IGTF, footer fields here use the 50-character width.
            if (vuelto.Length > nLongitudCierreFinalPiePagina) vuelto = vuelto.Substring(0, nLongitudCierreFinalPiePagina);
            lcadena = string.Empty;
            lcadena = PFTfiscal(direc);
            lcadena = PFTfiscal(telef);
            lcadena = PFTfiscal(num_fac);
            lcadena = PFtotal();
            return (lcadena == "OK");
        }      



        /// <summary>
        /// Funcion que devuelve un item
        /// </summary>
        /// <param name="tasa">ImpuestosItems(j).GetCodigoISLR(cConexion.StringConn). Codigo de iva </param>
        /// <param name="cantidad">Renglon.Cantidad.Value. Cantidad del producto a vender</param>
        /// <param name="precio">Renglon.Precio. Precio a vender </param>
        /// <param name="descripcion">Renglon.GetCodigoItemMaestro(cConexion.StringConn). Descripcion del producto </param>
        /// <param name="codigo"> Renglon.Armario. Codigo del producto </param>
        /// <param name="descuento">renglon.Descuento. Descuento a realizar</param>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            // Returned quantities are always sent as positive values.
            if (cantidad < 0) cantidad = cantidad * -1;
            if (descripcion.Length > nLongitudDevuelveRenglon) descripcion = descripcion.Substring(0, nLongitudDevuelveRenglon);
            lcadena = string.Empty;
            // The price is made net of the percentage discount before sending. For example, 100
            // with a 10 discount gives 100 - 10 = 90.
            decimal precioTmp = precio - (precio * descuento / 100);
            lcadena = Mi_enlace.Item_Fiscal("m", descripcion, devolverTasa(tasa), (double)cantidad, (double)precioTmp);
            return true;
        }

        /// <summary>
        /// Funcion cancela el documento en curso
        /// </summary>
        public override bool AnularFactura()
        {
            // Any exception counts as a failure, and success is reported only on an "OK" reply.
            try
            {
                lcadena = PFCancelaDoc("C", "0");
            }
            catch (Exception ex) { return false; }
            return lcadena == "OK";
        }

        /// <summary>
        /// Funcion que imprime datos de la impresora
        /// </summary>
        public override string Modelo2()
        {
            return string.Empty;
        }

        /// <summary>
        /// Funcion que indica si se realiza o no descuento por renglon
        /// </summary>
        public override bool PermiteDescRenglon()
        {
            return false;
        }

        /// <summary>
        /// Funcion que indica si se realiza o no descuento global
        /// </summary>
        public override bool PermiteDescGlobal()
        {
            return false;
        }

         /// <summary>
        /// Funcion que indica si se permite descuentos y reacargos en devolucion parciales.
        /// </summary>
        public override bool CapacidadDevuelveRparcial()
        {
            return true;
        }

        /// <summary>
        /// Permite la abrir la factura No Fiscal
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            // The non-fiscal document is open only when the DLL answers exactly "OK".
            return PFAbreNF() == "OK";
        }

        /// <summary>
        /// Funcion que imprime renglones en la factura
        /// </summary>
        /// <param name="linea">Descripcion que se imprime en la factura</param>
        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            return PFLineaNF(linea) == "OK";
        }

        /// <summary>
        /// Permite Cerrar la factura No Fiscal
        /// </summary>
        public override bool CierreDocumentoNOFiscal(string linea)
        {
            // The linea argument is not printed; the call only closes the document.
            return PFCierraNF() == "OK";
        }

        /// <summary>
        /// Funcion que retorna el numero del ultimo reporte Z.
        /// </summary>
        public override string UltimoZ()
        {
            // The status request is repeated every 20 ms while the DLL answers "TO", which means
            // about 500 tries over roughly 10 seconds. After that the method reads the buffer
            // anyway, even if the last request still timed out.
            string resul = PFestatus("N");
            for (int i = 0; ((resul == "TO") && (i <= 10000)); i = i + 20)
            {
                Thread.Sleep(20);
                resul = PFestatus("N");
            }
            // PFultimo returns the raw reply to the last request. The Z number sits at fixed
            // offset 61, four characters long. A shorter reply yields "".
            resul = PFultimo();
            if (!string.IsNullOrEmpty(resul) && resul.Length >= 65)
                resul = resul.Substring(61, 4);
            else
                resul = string.Empty;
            return resul;
        }

        /// <summary>
        /// Entrega el numero de la ultima factura 
        /// </summary>
        public override string UltimaFactura()
        {
            string resul = PFestatus("N");
            for (int i = 0; ((resul == "TO") && (i <= 10000)); i = i + 20)
            {
                Thread.Sleep(20);
                resul = PFestatus("N");
            }
            // The last invoice number is the eight characters at offset 43 of the "N" status
            // reply.
            resul = PFultimo();
            if (!string.IsNullOrEmpty(resul) && resul.Length >= 51)
                resul = resul.Substring(43, 8);
            else
                resul = string.Empty;
            return resul;
        }

        /// <summary>
        /// Entrega el numero de la ultima NC
        /// </summary>
        public override string UltimaNC()
        {
            // Credit note numbers come from the "T" status request, not from "N", at offset 33
            // with a length of 8.
            string resul = PFestatus("T");
            for (int i = 0; ((resul == "TO") && (i <= 10000)); i = i + 20)
            {
                Thread.Sleep(20);
                resul = PFestatus("T");
            }
            resul = PFultimo();
            if (!string.IsNullOrEmpty(resul) && resul.Length >= 41)
                resul = resul.Substring(33, 8);
            else
                resul = string.Empty;
            return resul;
        }

        /// <summary>
        /// Funcion que retorna el Serial de la impresora
        /// </summary>
        public override string SerialImpre()
        {
            // Polls the serial request with the same 20 ms loop and then takes ten characters at
            // offset 10 of the reply.
            string resul = PFSerial();
            for (int i = 0; ((resul == "TO") && (i <= 10000)); i = i + 20)
            {
                Thread.Sleep(20);
                resul = PFSerial();
            }
            resul = PFultimo();
            if (!string.IsNullOrEmpty(resul) && resul.Length >= 20)
                resul = resul.Substring(10, 10);
            else
                resul = string.Empty;
            return resul;
        }

        /// <summary>
        /// Funcion que indica si la impresora esta conectada o no
        /// </summary>
        public override bool ProbarConexion()
        {
            // Connected means only that the "N" status request answered exactly "OK". A timeout
            // counts as not connected.
            return (PFestatus("N") == "OK");
        }

        /// <summary>
        /// Funcion que indica si se realiza ño no recargo global
        /// </summary>
        public override bool PermiteRecargoGlobal()
        {
            return false;
        }

        /// <summary>
        /// Funcion que indica si se abre o no la gaveta de la impresora
        /// </summary>
        public override bool AbrirGaveta()
        {
            // Reports success without sending any command to the printer.
            return true;
        }

        /// <summary>
        /// Funcion que imprime el comentario de los renglones
        /// </summary>
        /// <param name="linea">Linea a imprimir en la factura</param>
        public override bool RenglonesComentario(string linea)
        {
            // Text is capped at nLongitudRenglonesComentario (80) and printed in chunks of
            // nLongitudCorteRenglonesComentario (20). For example, 45 characters print as lines of
            // 20, 20 and 5. Empty text prints nothing.
            int inicio = 0;
            if (linea.Length > nLongitudRenglonesComentario) linea = linea.Substring(0, nLongitudRenglonesComentario);
            for (int j = 0; j < linea.Length; j++)
            {
                // A chunk starts only at multiples of the cut width, and inicio moves forward in
                // step with j.
                if (j % nLongitudCorteRenglonesComentario == 0)
                {
                    string lcadenaTemp = string.Empty;
                    lcadenaTemp = linea.Substring(inicio, (linea.Length - j) >= nLongitudCorteRenglonesComentario ? nLongitudCorteRenglonesComentario : linea.Length - j);
                    PFTfiscal(lcadenaTemp);
                    inicio = j + nLongitudCorteRenglonesComentario;
                }
            }
            return true; 
        }

        /// <summary>
        /// Funcion que indica si maneja o no comentarios.
        /// </summary>
        public override bool ManejaComentario()
        {
            return false;
        }

        /// <summary>
        /// Funcion que indica si se imprime el comentario final
        /// </summary>
        /// <param name="Comentario">Comentario que sera impreso en el pie de pagina</param>
        /// <param name="vendedor">vendedor que realizo la venta</param>
        /// <param name="turno">turno del punto de venta</param>
        /// <param name="num_fac">numero de la factura de profit</param>
        /// <param name="caja">punto de venta</param>
        /// <param name="sucursal">sucursal donde se realiza la venta</param>
        /// <param name="cajero">usuario que realizo la venta</param>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            // With a <custom> block, only the custom/P500/linea elements are printed and every
            // other argument is ignored. num_fac is never printed by this method.
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument doc = XDocument.Parse(comentario);
                IEnumerable<XElement> elements = doc.Element("custom").Descendants("P500").Descendants("linea");
                foreach (var line in elements)
                {
                    PFTfiscal(line.Value);
                }
            }
            else
            {
                // Comparing against string.Empty skips empty fields, but a null field would reach
                // PFTfiscal.
                if (comentario != string.Empty) PFTfiscal(comentario);
                if (vendedor != string.Empty) PFTfiscal(vendedor);
                if (turno != string.Empty) PFTfiscal(turno);
                if (caja != string.Empty) PFTfiscal(caja);
                if (sucursal != string.Empty) PFTfiscal(sucursal);
                if (supervisor != string.Empty) PFTfiscal(supervisor);
                if (items != string.Empty) PFTfiscal(items);
            }
        }

        /// <summary>
        /// Funcion que indica si maneja o no comentario final.
        /// </summary>
        public override bool ManejaComentarioFinal()
        {
            return true;
        }

        /// <summary>
        /// Funcion recibe o no descuento y cargos para items
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            // Only a non-zero percentage is sent, as its complement. Recargo and the amounts are
            // ignored.
            if (descuento != 0) PFDescuento("Descuento Global", devolverDescuentoString(descuento));
            return true;
        }

        public override short TipoComentarioRenglon() { return 3; }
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

        public override string TotalFactEnCurso()
        {
            return "";
        }

        public override bool LimpiaBuffer()
        {
            throw new NotImplementedException();
        }

        public override bool ErrorEstatus()
        {
            throw new NotImplementedException();
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override bool manejaIGTF()
        {
            return true;
        }

        public override string validarTasas(Dictionary<string, decimal> pTasasImpuestos)
        {
            //Validando Tasas en la Impresora
            string resultado;
            string[] Array = new string[0];
            string iva_Gen, iva_Red, iva_Add, iva_Reg;
            string result = string.Empty;
            // The "W" status reply holds the tax rates as comma-separated fields. Fields 7, 8 and
            // 9 are taken as the general, reduced and additional rates. Trailing null characters
            // from the buffer are removed first so the last field compares cleanly. A reply with
            // fewer than 10 fields throws.
            resultado = PFestatus("W");
            string resulux = PFultimo();
            string temp = resulux;
            Array = temp.TrimEnd('\0').Split(',');
            iva_Gen = Array[7];
            iva_Red = Array[8];
            iva_Add = Array[9];
            iva_Reg = "0300";
            foreach (KeyValuePair<string, decimal> tipo in pTasasImpuestos)
            {
                // The configured rate is formatted with DecimalToStringPrint(…, 2, 2) and compared
                // as text with the printer field, so both sides must use the same format.
                string auxTasa = DecimalToStringPrint(tipo.Value, 2, 2);
                // Keys other than "G", "R" and "A" are not checked. The first mismatch returns its
                // message, and an empty string means every checked rate matched.
                switch (tipo.Key)
                {

                    case "G":
                        if (auxTasa != iva_Gen)
                            return result = "La tasa General de la impresora no coincide con el valor configurado en el sistema.";
                        break;

                    case "R":
                        if (auxTasa != iva_Red)
                            return result = "La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.";
                        break;

                    case "A":
                        if (auxTasa != iva_Add)
                            return result = "La tasa Adicional para bienes de consumo de la impresora no coincide con el valor configurado en el sistema.";
                        break;
                }


            }

            return result;
        }

        public override void cargarConfiguracionImpresora()
        {
            // These widths are the printable limits used by every truncation in this class. The
            // header is 38, item lines 80, footer fields 20 or 50, and comments 80 split into
            // chunks of 20.
            nLongitudEncabezado = 38;
            nLongitudRenglones = 80;
            nLongitudCierreFinal = 20;
            nLongitudCierreFinalPiePagina = 50;
            nLongitudDevuelveRenglon = 20;
            nLongitudRenglonesComentario = 80;
            nLongitudCorteRenglonesComentario = 20;
        }
    }
}
