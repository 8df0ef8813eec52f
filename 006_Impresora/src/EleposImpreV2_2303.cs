using System;
using System.Collections.Generic;
using System.Linq;

using System.Xml.Linq;


using VmaxComVe; //Dll de eleposvmax

namespace Impresora
{
    public class EleposImpreV2_2303 : Impresora
    {
        #region "PRIVADO" 

        #region Atributos

        private bool resp; //Para saber si los comandos para impresora fueron exitosos.
        private UInt32 retorno; //atributo que muestra los errores retornados por el impresor
        private string puertoImpresora; //Para indicar que puerto COM se esta utilizando
        private decimal montoE = 0; //Total acumulador base Exento
        private decimal montoG = 0; //Total acumulador base General
        private decimal montoR = 0; //Total acumulador base Reducido
        private decimal montoA = 0; //Total acumulador base Adicional
        private decimal montoP = 0; //Total acumulador base Percibido

        public static int pEnteraPrecio; //Parte Entera del precio de los Articulos en Factura
        public static int pDecimalPrecio; //Parte Decimal del precio de los articulos en Factura
        public static int pEnteraCantidad; //Parte Entera de la Cantidad de los articulos en Factura
        public static int pDecimalCantidad;//Parte Decimal de la Cantidad de los articulos en Factura

        //Parametros de Impresoras 2303 para Descuentos
        public static int pEnteraPrecioDescuento; //Parte Entera del monto de Descuento
        public static int pDecimalPrecioDescuento; //Parte Decimal del Monto de Descuento
        public static int pEnteraCantidadDescuento; //Parte Entera del Porcentaje de Descuento
        public static int pDecimalCantidadDescuento; //Parte Decimal del Porcentaje de Descuento

        //Parametros Impresoras 2303 para Descuento o Recargo Global
        public static int pEnteraDescRecGlobal; //Parte Entera del monto de descuento o recargo global
        public static int pDecimalDescRecGlobal; //Parte Decimal del Monto de descuento o recargo Global

        //Variables del Objeto Impresora
        private VmaxComVe.VmaxComClass objElepos = new VmaxComClass();
            #endregion

        #endregion
        #region "PUBLICOS"

        public EleposImpreV2_2303()
        {
            // The result of opening the port is discarded here, unlike the constructor that takes
            // a port name.
            this.objElepos.AbrirPuerto("COM1");
        }

        public EleposImpreV2_2303(string puerto)
        {
            this.retorno = this.objElepos.AbrirPuerto(puerto); //Abrimos Puerto Serial
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override string Modelo()
        {
            return "Elepos Vmax";
        }

        /// <summary>
        /// Envia los comandos para cargar el encabezado de la factura.
        /// </summary>
        /// <param name="cliente">El nombre del cliente.</param>
        /// <param name="rif">Rif o Ci del Cliente</param>
        /// <param name="direccion">La dirección del cliente.</param>
        /// <param name="telefono">El teléfono del cliente.</param>
        /// <param name="Nfact_profit">El número de la factura.</param>
        /// <returns></returns>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                // Same rule as in EncabezadoDevolucion: a "<custom>" address must parse as XML
                // with root "custom". Its first two I700 "linea" values override cliente and rif.
                if (direccion.ToLower().Contains("<custom>".ToLower()))
                {
                    XDocument xmlCustom = XDocument.Parse(direccion);
                    int i = 1;
                    foreach (var items in xmlCustom.Element("custom").Descendants("I700").Descendants("linea"))
                    {
                        if (i == 1)
                            cliente = items.Value;
                        else if (i == 2)
                            rif = items.Value;

                        i++;

                    }
                }

                //Seteamos los totales Base 
                montoE = 0;
                montoG = 0;
                montoR = 0;
                montoA = 0;

                //hacemos esta variº2o2303 parametrica porque ahi unos clientes que les gusta para otros no
                string tipoDocumento = "1";//varible de configuracion para el tipo de documento-solo servira para los docuemtnos de salida n/d n/c Etc. 
                string campoVacio = string.Empty;

                this.retorno = this.objElepos.AbrirCF(cliente, rif, tipoDocumento, campoVacio, campoVacio, campoVacio, campoVacio, 40);

                return this.retorno == 0 ? true : false;
            }
            catch (Exception ex)
            {

                // Rethrowing this way keeps only the message and drops the original exception type
                // and stack trace.
                throw new Exception(ex.Message);
            }
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        /// <summary>
        /// envia los comandos para cargar los renglones de la factura.
        /// </summary>
        /// <param name="tasa">La tasa a aplicar al renglón.</param>
        /// <param name="cantidad">La cantidad del artículo.</param>
        /// <param name="precio">El precio del artículo.</param>
        /// <param name="descripcion">La descripción del artículo.</param>
        /// <param name="codigo">El código del artículo.</param>
        /// <param name="descuento">El descuento a aplicar al renglón en porcentaje.</param>
        /// <param name="montoDescuento">El monto del descuento.</param>
        /// <param name="ComandoAux">Diccionario con el indicador de tasa del comando.</param>
        /// <returns></returns>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string cantidadFormat = this.DecimalToStringPrint(cantidad, EleposImpreV2_2303.pEnteraCantidad, EleposImpreV2_2303.pDecimalCantidad);
            string precioFormat = this.DecimalToStringPrint(precio, EleposImpreV2_2303.pEnteraPrecio, EleposImpreV2_2303.pDecimalPrecio);

            string cantidadDescFormat = this.DecimalToStringPrint(descuento, pEnteraCantidadDescuento, pDecimalCantidadDescuento);
            string precioDescFormat = this.DecimalToStringPrint(montoDescuento, pEnteraPrecioDescuento, pDecimalPrecioDescuento);

            string tipoVenta = "1"; //Solo es para pasar parametro indica que es venta Final
            string indicadorTasa = String.Empty;

            if (ComandoAux.Count > 0)
            {
                // ComandoAux must contain the key "TASA" whenever it is non-empty, or the indexer
                // throws KeyNotFoundException. Any symbol other than "!", "\"" or "#" maps to
                // indicator "0".
                if (ComandoAux["TASA"].ToString() == "!")
                    indicadorTasa = "1";
                else if (ComandoAux["TASA"].ToString() == "\"")
                    indicadorTasa = "2";
                else if (ComandoAux["TASA"].ToString() == "#")
                    indicadorTasa = "3";
                else
                    indicadorTasa = "0";
            }

            // When ComandoAux has entries, the rate sent to the printer comes from its "TASA"
            // symbol. The totals in sumaDeMontos are keyed by the same indicator.
            string tasaComando = ComandoAux.Count > 0 ? indicadorTasa : devolverTasa(tasa);
            // Descriptions of 20 or more characters are cut to their first 19 characters. Shorter
            // descriptions are sent unchanged.
            this.retorno = this.objElepos.Item(descripcion.Length >= 20 ? descripcion.Substring(0, 19) : descripcion, cantidadFormat, precioFormat, tasaComando, tipoVenta, 40);

            // The item is accumulated at its full rounded amount, quantity times price, before any
            // discount. The discount is subtracted afterwards as type "D", so the base for the
            // rate ends up net of the line discount. For example, 3 × 2.505 gives 7.515, which
            // rounds to 7.52.
            this.sumaDeMontos(Math.Round(((cantidad * precio)), 2, MidpointRounding.AwayFromZero), tasaComando, "F");

            if (descuento > 0)
            {
                string textoDesc = "Descuento " + descuento + "%"; //Descripcion Segun Formato
                string maxLongDescripcion = "1000"; //Longitud de la descripcion Segun configuracion
                string descFiscal = "0"; // En este caso debe mostrar descuento Aun en Factura Albaran

                this.retorno = this.objElepos.ItemDesc(textoDesc, maxLongDescripcion, precioDescFormat, tasaComando, descFiscal, 40);

                this.sumaDeMontos(Math.Round(montoDescuento, 2, MidpointRounding.AwayFromZero), tasaComando, "D");
            }

            return this.retorno == 0 ? true : false;
        }

        /// <summary>
        /// Envía los renglones de la devolución. Los renglones con devolución.
        /// </summary>
        /// <param name="tasa">La tasa a aplicar al renglón.</param>
        /// <param name="cantidad">La cantidad del artículo.</param>
        /// <param name="precio">El precio del artículo.</param>
        /// <param name="descripcion">La descripción del artículo.</param>
        /// <param name="codigo">El código del artículo.</param>
        /// <param name="descuento">El descuento aplicado a este artículo en porcentaje.</param>
        /// <param name="ComandoAux">Diccionario usado para CsContifico.</param>
        /// <returns></returns>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string cantidadFormat = this.DecimalToStringPrint(cantidad, EleposImpreV2_2303.pEnteraCantidad, EleposImpreV2_2303.pDecimalCantidad);
            string precioFormat = this.DecimalToStringPrint(precio, EleposImpreV2_2303.pEnteraPrecio, EleposImpreV2_2303.pDecimalPrecio);
            string descuentoPorcentual = Convert.ToString(descuento);
            // descuento is overwritten here with the amount derived from the percentage. Keep
            // descuentoPorcentual as the percentage text printed in the label. For example, a
            // price of 10 × quantity 2 × 15% gives 3.00.
            descuento = Decimal.Round(precio * cantidad * ((descuento) / 100), 2, MidpointRounding.AwayFromZero);
            string descuentoFormat = this.DecimalToStringPrint(descuento, pEnteraPrecioDescuento, pDecimalPrecioDescuento);

            //Asignamos tipo de venta Predeterminado en Factura
            string tipoVenta = "1";
            string indicadorTasa = String.Empty;

            if (ComandoAux.Count > 0)
            {
                if (ComandoAux["TASA"].ToString() == "d1")
                    indicadorTasa = "1";
                else if (ComandoAux["TASA"].ToString() == "d2")
                    indicadorTasa = "2";
                else if (ComandoAux["TASA"].ToString() == "d3")
                    indicadorTasa = "3";
                else
                    indicadorTasa = "0";
            }

            // The "d1", "d2" and "d3" symbols used for returns differ from the "!", "\"" and "#"
            // symbols used in RenglonesFactura.
            string tasaComando = ComandoAux.Count > 0 ? indicadorTasa : devolverTasa(tasa);

            if (ComandoAux.Count > 0)
            {
                if (ComandoAux["TASA"].ToString() == "d1")
                    indicadorTasa = "1";
                else if (ComandoAux["TASA"].ToString() == "d2")
                    indicadorTasa = "2";
                else if (ComandoAux["TASA"].ToString() == "d3")
                    indicadorTasa = "3";
                else
                    indicadorTasa = "0";
            }
            tasaComando = ComandoAux.Count > 0 ? indicadorTasa : devolverTasa(tasa);

            this.retorno = this.objElepos.ItemDev(descripcion.Length >= 20 ? descripcion.Substring(0, 19) : descripcion, cantidadFormat, precioFormat, tasaComando, tipoVenta, 40);

            this.sumaDeMontos(Math.Round((cantidad * precio), 2, MidpointRounding.AwayFromZero), tasaComando, "F"); //Acumulador Base Imponible del Renglon

            if (descuento > 0) //Hay Descuento en el Renglon de la Devolucion
            {
                string textoDesc = "Descuento " + descuentoPorcentual + "%"; //Descripcion Segun Formato
                string maxLongDescripcion = "1000"; //Longitud de la descripcion Segun configuracion
                // tipoVenta is reused here as the fiscal flag for the discount line, where "0"
                // marks the discount as non-fiscal.
                tipoVenta = "0"; //Indica si descuento lo deseamos fiscal 0 = No FISCAL

                this.retorno = this.objElepos.ItemDesc(textoDesc, maxLongDescripcion, descuentoFormat, tasaComando, tipoVenta, 40);

                this.sumaDeMontos(Math.Round(descuento, 2, MidpointRounding.AwayFromZero), tasaComando, "D");
            }

            return this.retorno == 0 ? true : false;
        }

        /// <summary>
        /// Cierra la Factura según las especificaciones solicitadas de Descuento o Recargo.
        /// </summary>
        /// <param name="descuento">Monto o Porcentaje de descuento global a agregar.</param>
        /// <param name="recargo">Monto o Porcentaje de recargo global a agregar.</param>
        /// <param name="montoDdescuento">Monto total del descuento.</param>
        /// <param name="montoRecargo">Monto total del recargo.</param>
        /// <returns>True/False</returns>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Cierra la Factura según las especificaciones solicitadas de Descuento o Recargo.
        /// </summary>
        /// <param name="descuento">Monto o Porcentaje de descuento global a agregar.</param>
        /// <param name="recargo">Monto o Porcentaje de recargo global a agregar.</param>
        /// <param name="montoDdescuento">Monto total del descuento.</param>
        /// <param name="montoRecargo">Monto total del recargo.</param>
        /// <returns>True/False</returns>
        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// CalcualInterno el Cierre de la factura al aplicar algún Recargo o Descuento en la Factura
        /// </summary>
        /// <param name="descuento">Porcentaje de descuento, en caso de que halla</param>
        /// <param name="recargo">Porcentaje de Recargo, en caso de que halla</param>
        /// <param name="montoDdescuento">Monto del Descuento</param>
        /// <param name="montoRecargo">Monto del Recargo</param>
        /// <param name="MensajeFooter">Mensaje en el pie de página.</param>
        /// <returns></returns>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            // Only the percentages are used. montoDdescuento and montoRecargo are not read, so the
            // global amounts depend on the bases accumulated since the header was opened.
            string descripcionDesc, montoExDescFormat, montoGDescFormat, montoRDescFormat, montoADescFormat, montoPDescFormat;
            string descripcionRec, montoExRecFormat, montoGRecFormat, montoRRecFormat, montoARecFormat, montoPRecFormat;

            // Each rate base gets its share of the global percentage, rounded to 2 decimals away
            // from zero. For example, montoG 150.25 at 10% gives 15.025, which rounds to 15.03.
            // All five amounts are computed even when the percentage is 0.
            decimal montoExDesc = Math.Round(((montoE * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoGDesc = Math.Round(((montoG * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoRDesc = Math.Round(((montoR * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoADesc = Math.Round(((montoA * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoPDesc = Math.Round(((montoP * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoExRec = Math.Round(((montoE * recargo) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoGRec = Math.Round(((montoG * recargo) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoRRec = Math.Round(((montoR * recargo) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoARec = Math.Round(((montoA * recargo) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoPRec = Math.Round(((montoP * recargo) / 100), 2, MidpointRounding.AwayFromZero);

            if (descuento > 0)
            {
                descripcionDesc = "Descuento Global";
                montoExDescFormat = DecimalToStringPrint(montoExDesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoGDescFormat = DecimalToStringPrint(montoGDesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoRDescFormat = DecimalToStringPrint(montoRDesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoADescFormat = DecimalToStringPrint(montoADesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoPDescFormat = DecimalToStringPrint(montoPDesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);

                this.retorno = this.objElepos.DescuentoCF(descripcionDesc, montoExDescFormat, montoGDescFormat, montoRDescFormat, montoADescFormat, montoPDescFormat);
            }

            if (recargo > 0)
            {
                descripcionRec = "Recargo Global";
                montoExRecFormat = DecimalToStringPrint(montoExRec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoGRecFormat = DecimalToStringPrint(montoGRec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoRRecFormat = DecimalToStringPrint(montoRRec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoARecFormat = DecimalToStringPrint(montoARec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoPRecFormat = DecimalToStringPrint(montoPRec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);

                this.retorno = this.objElepos.RecargoCF(descripcionRec, montoExRecFormat, montoGRecFormat, montoRRecFormat, montoARecFormat, montoPRecFormat);
            }

            // When both a discount and a surcharge are sent, only the surcharge result decides the
            // return value. When neither is sent, the result is whatever retorno held from the
            // previous command.
            return this.retorno == 0 ? true : false;
        }

        /// <summary>
        /// Cierre de la Factura comun para todas las impresoras fiscales
        /// </summary>
        /// <param name="tipo">Tipo de Formato de Factura a emitir</param>
        /// <param name="telefono">Teléfono del Cliente</param>
        /// <param name="direccion">Dirección del Cliente</param>
        /// <param name="vendedor">Nombre del Vendedor</param>
        /// <param name="turno">Número del Turno</param>
        /// <param name="num_fac">Número de Factura de EnContifico</param>
        /// <param name="caja">Número de caja</param>
        /// <param name="sucursal">Número de Sucursal</param>
        /// <param name="cajero">Número de Cajero</param>
        /// <param name="totalItems">Total de Items en la Factura.</param>
        /// <param name="vuelto"></param>
        /// <param name="totalPag">Total Pagado en la Factura.</param>
        /// <param name="formPago">Diccionario de String y Decimal, donde el String es el indicador de Tipo de Documento de Pago en Contifico y el Decimal el valor pagado por el mismo.</param>
        /// <returns>Si se cierra la Factura Devulve un Entero Igual a 1</returns>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            short indicador = 1;
            uint pagos = 0;

            if (String.IsNullOrEmpty(vuelto))
                vuelto = "0";

            // Default cash amount, which is change plus total paid. It is used only when formPago
            // is null, because each listed payment replaces it with its own amount.
            string montoEfecFormat = this.DecimalToStringPrint((Convert.ToDecimal(vuelto) + totalPag), EleposImpreV2_2303.pEnteraPrecio, EleposImpreV2_2303.pDecimalPrecio); //Indice Tipo Pago y Monto del Mismo para caso que exista el Efectivo en el Diccionario de Formas de Pago.
            // Impresora.dicformasDePago must contain key "02", or this throws before any payment
            // is sent.
            string formPago2603 = Impresora.dicformasDePago["02"]; //FormasPago como Efectivo para verificar en caso que no hubieran Formas de Pago
            decimal totalDivisas = 0; //Acumulador de Pago que son en Divisas
            if (formPago != null) //Hubo formas de pago
            {
                // Payments are sent in the order of dicformasDePago, not formPago. Keys in
                // formPago that are missing from dicformasDePago are silently skipped, as are zero
                // or negative amounts.
                foreach (var formPagos in Impresora.dicformasDePago) //Recorremos las formas de Pagos Permitidas en la Impresora
                {
                    if (formPago.ContainsKey(formPagos.Key)) //Contiene dicha forma de Pago
                    {
                        if (formPago[formPagos.Key] > 0) //Mayor a cero pues existe forma de pago
                        {
                            montoEfecFormat = this.DecimalToStringPrint((formPago[formPagos.Key]), EleposImpreV2_2303.pEnteraPrecio, EleposImpreV2_2303.pDecimalPrecio); //Formatea Pago para Cierre de factura
                            pagos |= this.objElepos.PagoCF(montoEfecFormat, formPagos.Value, indicador); //Se envia comando para cierre con totalPago
                            // Only payment keys "20" through "24" count toward the
                            // foreign-currency total printed by SubtotalT.
                            if (formPagos.Key.Equals("20") || formPagos.Key.Equals("21") || formPagos.Key.Equals("22") || formPagos.Key.Equals("23") || formPagos.Key.Equals("24")) //Recorremos los formPAgo que son de divisas
                                totalDivisas += (formPago[formPagos.Key]);
                        }
                    }
                }
            }
            else //En caso que no hallan formas de Pago escojo Efectivo por defecto 2603
            {
                pagos |= this.objElepos.PagoCF(montoEfecFormat, formPago2603, indicador);
            }
            this.retorno = this.objElepos.SubtotalT(DecimalToStringPrint(totalDivisas, 12, 2)); //Imprime el Total Pagado en Divisas
            this.retorno = this.objElepos.TextoNoFiscal(num_fac); //Imprimo Numero de Factura Al final
            this.retorno = this.objElepos.TextoNoFiscal(direc);
            this.retorno = this.objElepos.Cerrar(); //Cerramos El Cierre de la Factura en si

            // Returns 1 only when the printer took every payment and the close, else 0.
            return (pagos | this.retorno) == 0 ? 1 : 0;
        }

        /// <summary>
        /// Cierre de la Factura comun para todas las impresoras fiscales
        /// </summary>
        /// <param name="tipo">Tipo de Formato de Factura a emitir</param>
        /// <param name="telefono">Teléfono del Cliente</param>
        /// <param name="direccion">Dirección del Cliente</param>
        /// <param name="vendedor">Nombre del Vendedor</param>
        /// <param name="turno">Número del Turno</param>
        /// <param name="num_fac">Número de Factura de EnContifico</param>
        /// <param name="caja">Número de caja</param>
        /// <param name="sucursal">Número de Sucursal</param>
        /// <param name="cajero">Número de Cajero</param>
        /// <param name="totalItems">Total de Items en la Factura.</param>
        /// <param name="vuelto"></param>
        /// <param name="totalPag">Total Pagado en la Factura.</param>
        /// <param name="formPago">Diccionario de String y Decimal, donde el String es el indicador de Tipo de Documento de Pago en Contifico y el Decimal el valor pagado por el mismo.</param>
        /// <param name="pBaseIGTF">Base Imponible del Pago en Divisas</param>
        /// <returns>Si se cierra la Factura Devulve un Entero Igual a 1</returns>
        /// 
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago, decimal pBaseIGTF)
        {
            short indicador = 1;
            uint pagos = 0;
            decimal vueltoFac = 0;
            decimal totalDivisas = 0; //Acumulador de Pago que son en Divisas
            
            if (String.IsNullOrEmpty(vuelto))
                vuelto = "0";

            string montoEfecFormat = this.DecimalToStringPrint((Convert.ToDecimal(vuelto) + totalPag), EleposImpreV2_2303.pEnteraPrecio, EleposImpreV2_2303.pDecimalPrecio); //Indice Tipo Pago y Monto del Mismo para caso que exista el Efectivo en el Diccionario de Formas de Pago.
            string formPago2603 = Impresora.dicformasDePago["02"]; //FormasPago como Efectivo para verificar en caso que no hubieran Formas de Pago
            
            // The IGTF base is sent before the payments so the printer can compute the total
            // including IGTF. RetornoSubtotal.llSubtotal comes back in hundredths and is divided
            // by 100. For example, 11650 becomes 116.50.
            this.retorno = this.objElepos.SubtotalT_sinRetorno(DecimalToStringPrint(pBaseIGTF, 12, 2));
            decimal retornoIGTF = (decimal)this.objElepos.RetornoSubtotal.llSubtotal / 100; //Recuperamos el calculo de IGTF que calculo la impre

            if (formPago != null) //Hubo formas de pago
            {
                foreach (var formPagos in Impresora.dicformasDePago) //Recorremos las formas de Pagos Permitidas en la Impresora
                {
                    if (formPago.ContainsKey(formPagos.Key)) //Contiene dicha forma de Pago
                    {
                        if (formPago[formPagos.Key] > 0) //Mayor a cero pues existe forma de pago
                        {
                            montoEfecFormat = this.DecimalToStringPrint((formPago[formPagos.Key]), EleposImpreV2_2303.pEnteraPrecio, EleposImpreV2_2303.pDecimalPrecio); //Formatea Pago para Cierre de factura
                            pagos |= this.objElepos.PagoCF(montoEfecFormat, formPagos.Value, indicador); //Se envia comando para cierre con totalPago
                            // Unlike the overload without pBaseIGTF, every payment method is added
                            // here, not only the foreign-currency keys.
                            totalDivisas += formPago[formPagos.Key];
                        }
                    }
                }
                // The remainder of the printer's total that is not covered by the listed payments
                // is paid in cash further down. For example, a total of 116.50 with 100.00 paid
                // leaves 16.50.
                vueltoFac = retornoIGTF - totalDivisas;
            }
            else //En caso que no hallan formas de Pago escojo Efectivo por defecto 2603
            {
                // Cash is sent only when totalPag is positive. A zero total relies on the
                // remainder step below.
                if (totalPag > 0)
                    pagos |= this.objElepos.PagoCF(montoEfecFormat, formPago2603, indicador);
                vueltoFac = retornoIGTF - (Convert.ToDecimal(vuelto) + totalPag);
            }

            if (vueltoFac > 0)
            {
                montoEfecFormat = this.DecimalToStringPrint(vueltoFac, EleposImpreV2_2303.pEnteraPrecio, EleposImpreV2_2303.pDecimalPrecio); //Formatea Pago para Cierre de factura
                // The literal "Efectivo" is passed as the payment method here, instead of a value
                // from dicformasDePago.
                pagos |= this.objElepos.PagoCF(montoEfecFormat, "Efectivo", indicador); // Esto es necesario
            }

            if (pBaseIGTF > 0) //IGTF Aplico Base imponible
            {
                string montoConFormato = FormatDecimalToCultureInfo(pBaseIGTF);
                int tamaño = montoConFormato.Length;
                // Pads the label so the amount ends at column 40. If the formatted amount is
                // longer than 32 characters, PadRight adds nothing and the line grows past 40.
                this.retorno = this.objElepos.TextoNoFiscal("BI IGTF ".PadRight((40 - tamaño),' ') + montoConFormato);
            }

            this.retorno = this.objElepos.TextoNoFiscal(num_fac); //Imprimo Numero de Factura Al final
            this.retorno = this.objElepos.TextoNoFiscal(direc);
            this.retorno = this.objElepos.Cerrar(); //Cerramos El Cierre de la Factura en si

            return (pagos | this.retorno) == 0 ? 1 : 0;
        }

        /// <summary>
        /// Encabezado de la Nota de Crédito.
        /// </summary>
        /// <param name="cliente">Nombre del Cliente</param>
        /// <param name="rif">Rif o Cedula del Cliente</param>
        /// <param name="direccion"></param>
        /// <param name="telefono"></param>
        /// <param name="Nfact_profit">Número de la Factura a Devolver</param>
        /// <param name="fechafact">Fecha de la Factura</param>
        /// <param name="serial">Serial de la Impresora</param>
        /// <param name="Ndevol">Número de la Devolución</param>
        /// <returns></returns>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            // Applies only when direccion is non-null. Otherwise ToLower throws. An address
            // containing "<custom>" must be well-formed XML whose root is "custom", or
            // XDocument.Parse or Element throws.
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xmlCustom = XDocument.Parse(direccion);
                int i = 1;
                // The first "linea" under "I700" replaces the client name and the second replaces
                // the RIF. Any further lines are ignored.
                foreach (var items in xmlCustom.Element("custom").Descendants("I700").Descendants("linea"))
                {
                    if (i == 1)
                        cliente = items.Value;
                    else if (i == 2)
                        rif = items.Value;

                    i++;

                }
            }

            //Preinicializamos los montos por acumular


            this.montoE = 0; //Acumulador de la BI Exenta
            this.montoG = 0; //Acumulador de la BI General
            this.montoR = 0; //Acumulador de la BI Reducida
            this.montoA = 0; //Acumulador de la BI Adicional

            //hacemos esta variable parametrica porque ahi unos clientes que les gusta para otros no
            string tipodoc = "2";//varible de configuracion para el tipo de documento-solo servira para los docuemtnos de salida n/d n/c Etc. 
            string campoVacio = string.Empty;
            // fechafact must hold at least 16 characters, with the date in positions 0–9 and the
            // time in positions 11–15. Shorter text throws ArgumentOutOfRangeException.
            string fecha = fechafact.Substring(0, 10);
            string hora = fechafact.Substring(11, 5);

            this.retorno = this.objElepos.AbrirCF(cliente, rif, tipodoc, Nfact_profit, serial, fecha, hora, 40);

            //Envía el numero de la factura original a Devolver.
            string documentoDevuelto = "Fact. Orig: " + Nfact_profit;
            this.retorno = objElepos.TextoNoFiscal(documentoDevuelto);
            //Envía inea en blanco hasta ver regla de imprecion
            documentoDevuelto = "----------------------------------------";
            this.retorno = objElepos.TextoNoFiscal(documentoDevuelto);

            // Only the result of the last separator line decides the return value. A failure from
            // AbrirCF is not reported.
            return this.retorno == 0 ? true : false;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Renglones de la nota de crédito.
        /// </summary>
        /// <param name="tasa">La tasa a aplicar al renglón (12% o 16% -> Adicional, 8% General, 0% o Exento)</param>
        /// <param name="cantidad">La cantidad del artículo a devolver</param>
        /// <param name="precio">El precio del artículo a devolver</param>
        /// <param name="descripcion">La descripción del artículo a devolver</param>
        /// <param name="codigo">El código del artículo a devolver (no usado actualmente)</param>
        /// <param name="descuento">El descuento realizado en porcentaje del artículo a devolver</param>
        /// <returns>True/False</returns>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string cantidadFormat = this.DecimalToStringPrint(cantidad, EleposImpreV2_2303.pEnteraCantidad, EleposImpreV2_2303.pDecimalCantidad);
            string precioFormat = this.DecimalToStringPrint(precio, EleposImpreV2_2303.pEnteraPrecio, EleposImpreV2_2303.pDecimalPrecio);

            //Asignamos tipo de venta Predeterminado en Factura
            string tipoVenta = "0"; //Identificador 0 - Fiscal según normativa 6079

            // Unlike the other item methods, this one cuts descriptions to 20 characters.
            this.retorno = this.objElepos.Item(descripcion.Length >= 20 ? descripcion.Substring(0, 20) : descripcion, cantidadFormat, precioFormat, devolverTasa(tasa), tipoVenta, 40);

            return this.retorno == 0 ? true : false;
        }

        /// <summary>
        /// Cierre parcial de una devolución con descuentos o recargos (a nivel de factura).
        /// </summary>
        /// <param name="descuento">El monto o porcentaje del descuento a aplicar.</param>
        /// <param name="recargo">El monto o porcentaje del recargo a aplicar.</param>
        /// <param name="montoDescuento">Monto Total del Descuento</param>
        /// <param name="montoRecargo">Monto Total del Recargo</param>
        /// <returns></returns>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {

            // Same per-base global discount and surcharge calculation as
            // CierreFacturaParcialInterno, using the bases accumulated since EncabezadoDevolucion.
            string descripcionDesc, montoExDescFormat, montoGDescFormat, montoRDescFormat, montoADescFormat, montoPDescFormat;
            string descripcionRec, montoExRecFormat, montoGRecFormat, montoRRecFormat, montoARecFormat, montoPRecFormat;

            decimal montoExDesc = Math.Round(((montoE * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoGDesc = Math.Round(((montoG * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoRDesc = Math.Round(((montoR * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoADesc = Math.Round(((montoA * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoPDesc = Math.Round(((montoP * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoExRec = Math.Round(((montoE * recargo) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoGRec = Math.Round(((montoG * recargo) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoRRec = Math.Round(((montoR * recargo) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoARec = Math.Round(((montoA * recargo) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montoPRec = Math.Round(((montoP * recargo) / 100), 2, MidpointRounding.AwayFromZero);

            if (descuento > 0)
            {
                descripcionDesc = "Descuento Global";
                montoExDescFormat = DecimalToStringPrint(montoExDesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoGDescFormat = DecimalToStringPrint(montoGDesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoRDescFormat = DecimalToStringPrint(montoRDesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoADescFormat = DecimalToStringPrint(montoADesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoPDescFormat = DecimalToStringPrint(montoPDesc, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);

                this.retorno = this.objElepos.DescuentoCF(descripcionDesc, montoExDescFormat, montoGDescFormat, montoRDescFormat, montoADescFormat, montoPDescFormat);
            }

            if (recargo > 0)
            {
                descripcionRec = "Recargo Global";
                montoExRecFormat = DecimalToStringPrint(montoExRec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoGRecFormat = DecimalToStringPrint(montoGRec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoRRecFormat = DecimalToStringPrint(montoRRec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoARecFormat = DecimalToStringPrint(montoARec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);
                montoPRecFormat = DecimalToStringPrint(montoPRec, EleposImpreV2_2303.pEnteraDescRecGlobal, EleposImpreV2_2303.pDecimalDescRecGlobal);

                this.retorno = this.objElepos.RecargoCF(descripcionRec, montoExRecFormat, montoGRecFormat, montoRRecFormat, montoARecFormat, montoPRecFormat);
            }

            return this.retorno == 0 ? true : false;
        }

        /// <summary>
        /// Cierra documento de la devolucion. Cuando el método termina, se asume que se reimprime el documento.
        /// </summary>
        /// <param name="tipo">El tipo de formato de devolución.</param>
        /// <param name="telef">El teléfono del cliente.</param>
        /// <param name="direc">La dirección del cliente.</param>
        /// <param name="vendedor">El nombre del vendedor.</param>
        /// <param name="turno">El número del turno.</param>
        /// <param name="num_fac">El código de la empresa o el número de factura si no existe. El código será el número de la factura (pero sin guión ni números), en dado caso.</param>
        /// <param name="caja">El número de la caja.</param>
        /// <param name="sucursal">El número de la sucursal.</param>
        /// <param name="cajero">El número del cajero.</param>
        /// <param name="totalItems">El número total de productos.</param>
        /// <param name="vuelto">Campo no usado.</param>
        /// <returns></returns>
        /// 
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            this.retorno = this.objElepos.Subtotal();

            direc = String.IsNullOrEmpty(direc) ? String.Empty : "Direcci" + '\u00A2' + "n : " + direc;
            telef = String.IsNullOrEmpty(telef) ? String.Empty : "Telefono: " + telef;

            this.retorno = this.objElepos.TextoNoFiscal(direc);
            this.retorno = this.objElepos.TextoNoFiscal(telef);
            this.retorno = this.objElepos.TextoNoFiscal(num_fac);
            this.retorno = this.objElepos.Cerrar();

            // Returns true only when the printer took the close.
            return this.retorno == 0 ? true : false;
        }

        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal biIGTF)
        {
            // The IGTF base is sent to the printer even when it is 0. The printed "BI IGTF" line
            // appears only when it is positive.
            string montoFormat = this.DecimalToStringPrint(biIGTF, 12, 2);
            this.retorno = this.objElepos.SubtotalT_sinRetorno(montoFormat);
            //Busco Imprimir la Base Imponible en la Factura
            if (biIGTF > 0) //IGTF Aplico Base imponible
            {
                string montoConFormato = FormatDecimalToCultureInfo(biIGTF);
                int tamaño = montoConFormato.Length;
                this.retorno = this.objElepos.TextoNoFiscal("BI IGTF ".PadRight((40 - tamaño),' ')  + montoConFormato);
            }

            direc = String.IsNullOrEmpty(direc) ? String.Empty : "Direcci" + '\u00A2' + "n : " + direc;
            telef = String.IsNullOrEmpty(telef) ? String.Empty : "Telefono: " + telef;

            this.retorno = this.objElepos.TextoNoFiscal(direc);
            this.retorno = this.objElepos.TextoNoFiscal(telef);
            this.retorno = this.objElepos.TextoNoFiscal(num_fac);
            this.retorno = this.objElepos.Cerrar();

            return this.retorno == 0 ? true : false;
        }

        /// <summary>
        /// Establece el indicador de la tasa de la impresora a partir del valor recibe.
        /// [0] Exengo
        /// [1] General
        /// [2] Reducida
        /// [3] Adicional
        /// [4] Percibido
        /// </summary>
        /// <param name="tasa">El valor de la tasa en líneas con 2 decimales.</param>
        private string devolverTasa(string tasa)
        {
            decimal tasaUsuario;
            string indicador = String.Empty;

            // TryParse uses the current culture, so "16.00" may fail to parse or parse differently
            // under a culture that uses a comma as the decimal separator.
            if (Decimal.TryParse(tasa, out tasaUsuario))
            {
                if (tasaUsuario == (decimal)12.00M || tasaUsuario == (decimal)16.00M)
                    indicador = "1";
                else if (tasaUsuario == (decimal)8.00M)
                    indicador = "2";
                else if (tasaUsuario == (decimal)10.00M || tasaUsuario == (decimal)22.00M || tasaUsuario == (decimal)31.00M)
                    indicador = "3";
                else
                    indicador = "0";
            }

            return indicador;
        }

        /// <summary>
        /// tipo "F" adds the amount to the base for the rate, and any other value subtracts it. An
        /// empty indicator from unparseable text matches no case, so the amount is dropped.
        /// </summary>
        private void sumaDeMontos(decimal monto, string tasa, string tipo)
        {
            string indicadorTasa = tasa;
            // The indicator is never null, so this check always passes. Empty indicators are
            // handled by the switch falling through.
            if (indicadorTasa != null)
            {
                switch (indicadorTasa)
                {
                    case "0":
                        this.montoE = tipo == "F" ? this.montoE + monto : this.montoE - monto;
                        break;
                    case "1":
                        this.montoG = tipo == "F" ? this.montoG + monto : this.montoG - monto;
                        break;
                    case "2":
                        this.montoR = tipo == "F" ? this.montoR + monto : this.montoR - monto;
                        break;
                    case "3":
                        this.montoA = tipo == "F" ? this.montoA + monto : this.montoA - monto;
                        break;
                    case "4":
                        this.montoP = tipo == "F" ? this.montoP + monto : this.montoP - monto;
                        break;
                }
            }
        }

        /// <summary>
        /// Envía comandos para cerrar la factura y hacer un reporte X del sistema en la impresora fiscal.
        /// </summary>
        /// <returns>True/False</returns>
        public override bool ReporteX()
        {
            return this.objElepos.ReporteX() == 0 ? true : false;
        }

        /// <summary>
        /// Envía comandos para cerrar la factura y hacer un reporte Z del sistema en la impresora fiscal.
        /// </summary>
        /// <returns>True/False</returns>
        public override bool ReporteZ()
        {
            this.retorno = this.objElepos.ReporteZ();
            // Blocks the calling thread for 15 seconds after the Z report, giving the printer time
            // to finish before the next command.
            System.Threading.Thread.Sleep(15000);

            return this.retorno == 0 ? true : false;
        }

        public override bool ManejaComentarioFinal()
        {
            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        public override bool ErrorEstatus()
        {
            throw new NotImplementedException();
        }

        public override bool AbreDocumentoNOFiscal()
        {
            this.retorno = this.objElepos.AbrirDNF();
            return this.retorno == 0 ? true : false;
            
        }

        public override bool LimpiaBuffer()
        {
            return true;
        }

        public override bool AnularFactura()
        {
            this.retorno = this.objElepos.Cancelar();
            return this.retorno == 0 ? true : false;
        }

        public override string Modelo2()
        {
            return string.Empty;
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

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            this.retorno = this.objElepos.TextoNoFiscal(linea);
            return this.retorno == 0 ? true : false;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            this.retorno = this.objElepos.CerrarDNF();
            return this.retorno == 0 ? true : false;
        }

        public override string UltimoZ()
        {
            try
            {
                string valorErr = string.Empty;
                this.retorno = this.objElepos.ObtenerReporteMf(valorErr); //Solicitamos Reporte de Impresora con lo que necesitamos

                // The last Z number is padded to 8 digits. For example, 42 becomes "00000042". The
                // result of ObtenerReporteMf is not checked.
                return Convert.ToString(this.objElepos.RetornoMF.uiUltNumZ).Trim().PadLeft(8, '0');

            }
            catch (Exception)
            {
                return null;
            }
        }

        public override string UltimaFactura()
        {
            try
            {
                this.retorno = this.objElepos.ObtenerContadores();

                uint numFactura = this.objElepos.RetornoContadores.uiUltFacturaAbierta;

                // Padded to 9 digits. For example, 1234 becomes "000001234".
                return numFactura.ToString().Trim().PadLeft(9, '0');

            }
            catch (Exception)
            {
                return null;
            }
        }

        public override string UltimaNC()
        {
            try
            {
                this.retorno = this.objElepos.ObtenerContadores();

                uint numFactura = this.objElepos.RetornoContadores.uiUltNCAbierta;
                return numFactura.ToString().Trim().PadLeft(9, '0');

            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Devuelve el serial de la impresora Actual
        ///  </summary>
        public override string SerialImpre()
        {
            try
            {
                this.retorno = this.objElepos.ObtenerReporteInformativo();

                // A null serial is shown as ten question marks. An empty serial is returned as an
                // empty string.
                return this.objElepos.RetornoMI.sSerial == null ? "??????????" : this.objElepos.RetornoMI.sSerial;

            }
            catch (Exception)
            {
                return null;
            }
        }

        public override bool ProbarConexion()
        {
            try
            {
                this.retorno = this.objElepos.ObtenerReporteInformativo();
                // The connection counts as working only when the printer reports a non-empty
                // serial.
                return (string.IsNullOrEmpty(this.objElepos.RetornoMI.sSerial)) ? false : true;
            }
            catch
            {
                throw new Exception("No se pudo establecer conexión con la Impresora Fiscal");
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return false;
        }

        public override bool AbrirGaveta()
        {
            return true;
        }

        public override bool RenglonesComentario(string linea)
        {
            return true;
        }

        public override bool ManejaComentario()
        {
            return false;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            // Custom XML comments print every "linea" under "P700". The check is case-insensitive
            // only for the comment text, and a null comment throws.
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument xmlCustom = XDocument.Parse(comentario);
                foreach (var items1 in xmlCustom.Element("custom").Descendants("P700").Descendants("linea"))
                {
                    string dato = items1.Value;//Obtenemos el texto de la etiqueta linea
                    this.retorno = this.objElepos.TextoNoFiscal(dato);//Imprimimos el texto del custom
                }
            }
            else //Normal sin Custom
            {
                string datos = string.Empty;
                if (comentario != string.Empty) //Cabecera
                {
                    // Comments of 40 or more characters are cut to their first 39 characters.
                    datos = comentario.Length >= 40 ? comentario.Substring(0, 39) : comentario; //Limitamos a 39 para que imprente no al parecer son 39 los caracteres que aguanta?
                    this.retorno = this.objElepos.TextoNoFiscal(datos);
                }

                if (vendedor != string.Empty)
                {
                    datos = vendedor;
                    this.retorno = this.objElepos.TextoNoFiscal(datos);
                }
                if (turno != string.Empty)
                {
                    datos = turno;
                    this.retorno = this.objElepos.TextoNoFiscal(datos);
                }
                if (caja != string.Empty)
                {
                    datos = caja;
                    this.retorno = this.objElepos.TextoNoFiscal(datos);
                }
                if (sucursal != string.Empty)
                {
                    datos = sucursal;
                    this.retorno = this.objElepos.TextoNoFiscal(datos);
                }
                if (supervisor != string.Empty)
                {
                    datos = supervisor;
                    this.retorno = this.objElepos.TextoNoFiscal(datos);
                }
                if (items != string.Empty)
                {
                    datos = items;
                    this.retorno = this.objElepos.TextoNoFiscal(datos);
                }
            }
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

        public override string validarTasas(Dictionary<string, decimal> pTasasImpuestos)
        {
            string msgError = string.Empty;
            UInt32 retorno = 0;

            retorno = this.objElepos.ObtenerReporteInformativo();

            string tasaGenImpre, tasaRedImpre, tasaAdiImpre, tasaIGTF;

            // Each printer rate is left-padded with one "0" whenever its text length is not 4. For
            // example, "800" becomes "0800". This must match DecimalToStringPrint(value, 2, 2) for
            // the comparison below.
            tasaGenImpre = this.objElepos.RetornoMI.sTasa_1.ToString().Length != 4 ? "0" + this.objElepos.RetornoMI.sTasa_1.ToString() : tasaGenImpre = this.objElepos.RetornoMI.sTasa_1.ToString();
            tasaRedImpre = this.objElepos.RetornoMI.sTasa_2.ToString().Length != 4 ? "0" + this.objElepos.RetornoMI.sTasa_2.ToString() : tasaRedImpre = this.objElepos.RetornoMI.sTasa_2.ToString();
            tasaAdiImpre = this.objElepos.RetornoMI.sTasa_3.ToString().Length != 4 ? "0" + this.objElepos.RetornoMI.sTasa_3.ToString() : tasaAdiImpre = this.objElepos.RetornoMI.sTasa_3.ToString();
            tasaIGTF = this.objElepos.RetornoMI.sTasaIGTF.ToString().Length != 4 ? "0" + this.objElepos.RetornoMI.sTasaIGTF.ToString() : tasaIGTF = this.objElepos.RetornoMI.sTasaIGTF.ToString();


            foreach (var tasasImpuestos in pTasasImpuestos)
            {
                // A configured rate is formatted as 2 integer and 2 decimal digits before
                // comparing. Only keys "G", "R", "A" and "II" are checked, and the first mismatch
                // is returned.
                string tasaConFormato = DecimalToStringPrint(tasasImpuestos.Value, 2, 2);

                if (tasasImpuestos.Key.Equals("G"))
                    if (!tasaConFormato.Equals(tasaGenImpre))
                        return msgError = "La tasa General de la impresora no coincide con el valor configurado en el sistema.";
                if (tasasImpuestos.Key.Equals("R"))
                    if (!tasaConFormato.Equals(tasaRedImpre))
                        return msgError = "La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.";
                if (tasasImpuestos.Key.Equals("A"))
                    if (!tasaConFormato.Equals(tasaAdiImpre))
                        return msgError = "La tasa Adicional para bienes de consumo de la impresora no coincide con el valor configurado en el sistema.";

                if (tasasImpuestos.Key.Equals("II"))
                    if (!tasaConFormato.Equals(tasaIGTF))
                        return msgError = "IGTF para pago en moneda internacional de la impresora no coincide con el valor configurado en el sistema.";

            }

            // An empty string means every checked rate matched.
            return msgError;
        }

        /// <summary>
        /// Cargar Configuración de Impresora
        /// </summary>
        public override void cargarConfiguracionImpresora()
        {
            //Parametros de Impresoras para decilmales de monto del articulo
            EleposImpreV2_2303.pEnteraPrecio = 10;
            EleposImpreV2_2303.pDecimalPrecio = 2;

            //Parametros de Impresoras para decimales de la cantidad del Articulo
            EleposImpreV2_2303.pEnteraCantidad = 5;
            EleposImpreV2_2303.pDecimalCantidad = 3;

            //Parametros de Impresoras 2303 para Descuentos
            EleposImpreV2_2303.pEnteraPrecioDescuento = 10;
            EleposImpreV2_2303.pDecimalPrecioDescuento = 2;
            //Parametros de Impresoras 2303 para Descuentos
            EleposImpreV2_2303.pEnteraCantidadDescuento = 5;
            EleposImpreV2_2303.pDecimalCantidadDescuento = 3;

            //Parametros de Impresoras 2303 para Descuento o Recargo Global
            EleposImpreV2_2303.pEnteraDescRecGlobal = 10;
            EleposImpreV2_2303.pDecimalDescRecGlobal = 2;
        }

        public override bool manejaIGTF()
        {
            return true;
        }
        #endregion

    }
}
