using System;
using System.Collections.Generic;
using System.Collections;
using System.Windows.Forms;
using System.Xml.Linq;

namespace Impresora
{
    public class EleposImpreV2 : Impresora
    {
        private bool resp;
        private uint retorno;
        private string puertoImpresora;
        private decimal montoE = 0;
        private decimal montoG = 0;
        private decimal montoR = 0;
        private decimal montoA = 0;
        private decimal montoP = 0;
        private VmaxComVe.VmaxComClass objElepos = new VmaxComVe.VmaxComClass();

        /// <summary>
        /// With this constructor, the result of opening the port is not kept in retorno.
        /// </summary>
        public EleposImpreV2() { objElepos.AbrirPuerto("COM1"); }
        public EleposImpreV2(string puerto) { retorno = objElepos.AbrirPuerto(puerto); }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override string Modelo()
        {
            return "Elepos Vmax";
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                // When the address contains an XML block, the first two <linea> elements under
                // custom/I700 replace the client name and RIF. If it is not well-formed XML, or
                // the custom root is missing, an exception is thrown.
                if (direccion.ToLower().Contains("<custom>".ToLower()))
                {
                    XDocument doc = XDocument.Parse(direccion);
                    int i = 1;
                    IEnumerable<XElement> rows = doc.Element("custom").Descendants("I700").Descendants("linea");
                    foreach (XElement x in rows)
                    {
                        if (i == 1) cliente = x.Value;
                        else if (i == 2) rif = x.Value;
                        i++;
                    }
                }

                // The running totals are reset here so a new invoice does not inherit amounts from
                // the previous document. montoP is not reset, so it keeps whatever value it
                // already had.
                montoE = 0;
                montoG = 0;
                montoR = 0;
                montoA = 0;
                string tipo = "1";
                string fecha_factura_afec = string.Empty;
                retorno = objElepos.AbrirCF(cliente, rif, tipo, fecha_factura_afec, fecha_factura_afec, fecha_factura_afec, fecha_factura_afec, 40);
                return (retorno == 0 ? true : false); //retorno igual a cero la operación se realizó con éxito
            }
            catch (Exception x)
            {
                // The exception is rethrown with only its message, so the original type and stack
                // trace are dropped.
                throw new Exception(x.Message);
            }
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string Scantidad = devolverCantidadEnString(cantidad, 3);
            string Sprecio = devolverCantidadEnString(precio, 2);
            // montoDescuento is the amount actually printed as the line discount. descuento is
            // used only as a percentage to label the line and to decide whether a discount line is
            // printed at all.
            string SdescuenPorcentaje = devolverCantidadEnString(montoDescuento, 2);
            string Smonto_descuento = devolverCantidadEnString(descuento, 2);
            string SmontoSingo = devolverCantidadEnString(montoDescuento, 2);

            string tipo = "1";
            string tasaS = string.Empty;
            //Si se ha enviado el comando TASA, la tasa del renglón se toma de ese comando.
            if (ComandoAux.Count > 0)
            {
                // When any auxiliary command is present, the "TASA" key must exist or the
                // dictionary lookup throws. Its value picks the printer rate directly, and the
                // totals below are bucketed by that same rate.
                if (ComandoAux["TASA"].ToString() == "!") tasaS = "1";//tasa1
                else if (ComandoAux["TASA"].ToString() == "\"") tasaS = "2";//tasa2
                else if (ComandoAux["TASA"].ToString() == "#") tasaS = "3";//tasa3
                else tasaS = "0";//Exenta en cualquier otro caso
            }
            string s_tasa = (ComandoAux.Count > 0) ? tasaS : devolverTasa(tasa);
            // Descriptions of 20 or more characters are cut to 19, so at most 19 characters are
            // sent to the printer.
            retorno = objElepos.Item(descripcion.Length >= 20 ? descripcion.Substring(0, 19) : descripcion, Scantidad, Sprecio, s_tasa, tipo, 40);
            //Aqui se realiza una suma de los montos que es necesario para el descuento que se realiza luego
            sumaDeMontos(Math.Round(cantidad * precio, 2, MidpointRounding.AwayFromZero), s_tasa, "F");

            if (descuento > 0)
            {
                string descripcion_descuento = "Descuento " + descuento + "%";
                string precio_descuento = "1000";
                string tipo_2 = "0";
                // The discount is sent as its own printer line right after its item, using the
                // item's rate slot. If the item call failed, its return code is overwritten by
                // this one.
                retorno = objElepos.ItemDesc(descripcion_descuento, precio_descuento, SmontoSingo, s_tasa, tipo_2, 40);
                //Aqui se realiza una suma de los descuentos que es necesario para el descuento que se realiza luego
                sumaDeMontos(Math.Round(montoDescuento, 2, MidpointRounding.AwayFromZero), s_tasa, "D");
            }

            return (retorno == 0 ? true : false); //retorno igual a cero la operación se realizó con éxito
        }

        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string Scantidad = devolverCantidadEnString(cantidad, 3);
            string Sprecio = devolverCantidadEnString(precio, 2);
            string Sdescuento = System.Convert.ToString(descuento);
            // descuento comes in as a percentage and is turned into an amount here. For example, 2
            // × 10.00 at 15% gives 3.00. The original percentage text is kept in Sdescuento for
            // the printed label.
            descuento = decimal.Round(precio * cantidad * (descuento / 100), 2, MidpointRounding.AwayFromZero);
            string Smonto_descuento = devolverCantidadEnString(descuento, 2);

            string Stipo1 = "1";
            string Stasa = string.Empty;
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux["TASA"].ToString() == "d1") Stasa = "1";//tasa1
                else if (ComandoAux["TASA"].ToString() == "d2") Stasa = "2";//tasa2
                else if (ComandoAux["TASA"].ToString() == "d3") Stasa = "3";//tasa3
                else Stasa = "0";//Exenta en cualquier otro caso
            }

            string s_tasa = (ComandoAux.Count > 0) ? Stasa : devolverTasa(tasa);

            // This repeats the rate lookup above and produces the same s_tasa.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux["TASA"].ToString() == "d1") Stasa = "1";//tasa1
                else if (ComandoAux["TASA"].ToString() == "d2") Stasa = "2";//tasa2
                else if (ComandoAux["TASA"].ToString() == "d3") Stasa = "3";//tasa3
                else Stasa = "0";//Exenta en cualquier otro caso
            }

            s_tasa = (ComandoAux.Count > 0) ? Stasa : devolverTasa(tasa);

            retorno = objElepos.ItemDev(descripcion.Length >= 20 ? descripcion.Substring(0, 19) : descripcion, Scantidad, Sprecio, s_tasa, Stipo1, 40);
            //Aqui se realiza una suma de los montos que es necesario para el descuento que se realiza luego
            sumaDeMontos(Math.Round(cantidad * precio, 2, MidpointRounding.AwayFromZero), s_tasa, "F");

            if (descuento > 0)
            {
                string descripcion_descuento = "Descuento " + Sdescuento + "%";
                string precio_descuento = "1000";
                Stipo1 = "0";
                retorno = objElepos.ItemDesc(descripcion_descuento, precio_descuento, Smonto_descuento, s_tasa, Stipo1, 40);
                //Aqui se realiza una suma de los descuentos que es necesario para el descuento que se realiza luego
                sumaDeMontos(Math.Round(descuento, 2, MidpointRounding.AwayFromZero), s_tasa, "D");
            }

            return (retorno == 0 ? true : false);
        }

        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            uint globales = 0;
            if (descuento > 0)
            {
                //Calculo del descuento en cada tasa segun porcentaje ingresado
                decimal descuentoE = Math.Round((montoE * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                decimal descuentoG = Math.Round((montoG * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                decimal descuentoR = Math.Round((montoR * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                decimal descuentoA = Math.Round((montoA * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                decimal descuentoP = Math.Round((montoP * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                string descrip_descuento = "Descuento Global";
                string SmontoE_descuento = devolverCantidadEnString(descuentoE, 2);
                string SmontoG_descuento = devolverCantidadEnString(descuentoG, 2);
                string SmontoR_descuento = devolverCantidadEnString(descuentoR, 2);
                string SmontoA_descuento = devolverCantidadEnString(descuentoA, 2);
                string SmontoP_descuento = devolverCantidadEnString(descuentoP, 2);
                globales |= objElepos.DescuentoCF(descrip_descuento, SmontoE_descuento, SmontoG_descuento, SmontoR_descuento, SmontoA_descuento, SmontoP_descuento);
            }

            if (recargo > 0)
            {
                //Calculo del recargo en cada tasa segun porcentaje ingresado
                decimal recargoE = Math.Round((montoE * recargo) / 100, 2, MidpointRounding.AwayFromZero);
                decimal recargoG = Math.Round((montoG * recargo) / 100, 2, MidpointRounding.AwayFromZero);
                decimal recargoR = Math.Round((montoR * recargo) / 100, 2, MidpointRounding.AwayFromZero);
                decimal recargoA = Math.Round((montoA * recargo) / 100, 2, MidpointRounding.AwayFromZero);
                decimal recargoP = Math.Round((montoP * recargo) / 100, 2, MidpointRounding.AwayFromZero);

                string descrip_recargo = "Recargo Global";
                string SmontoE_recargo = devolverCantidadEnString(recargoE, 2);
                string SmontoG_recargo = devolverCantidadEnString(recargoG, 2);
                string SmontoR_recargo = devolverCantidadEnString(recargoR, 2);
                string SmontoA_recargo = devolverCantidadEnString(recargoA, 2);
                string SmontoP_recargo = devolverCantidadEnString(recargoP, 2);
                globales |= objElepos.RecargoCF(descrip_recargo, SmontoE_recargo, SmontoG_recargo, SmontoR_recargo, SmontoA_recargo, SmontoP_recargo);
            }
            // A global discount or surcharge that the printer refused fails the close, as a refused
            // Subtotal does.
            retorno = objElepos.Subtotal();
            return ((globales | retorno) == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito

        }

        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja,
            string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            Dictionary<string, string> formPagoS = new Dictionary<string, string>();
            foreach (var item in formPago)
                formPagoS.Add(item.Key, item.Value.ToString());
            return CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, formPagoS);
        }

        private int CierreFacturaFinalS(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja,
            string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, string> formPago)
        {
            short iPago = 1;
            uint pagos = 0;

            //El campo vuelto puede ser vacio.
            if (vuelto == "")
                vuelto = "0";

            //El monto debe ser la suma de lo que se pagó en la factura (sin contar la parte de vuelto), más lo que contenga
            //la variable vuelto.
            string Smonto = devolverCantidadEnString(Convert.ToDecimal(vuelto) + totalPag, 2);

            // The description text is padded with spaces to 20 characters to fill the printer's
            // fixed-width field.
            string tipo_pago = "Efectivo            ";
            string iTipoPago = "01";
            if (formPago != null)
            {
                // Only the keys "02", "05" and "09" are read, in that order; other keys in
                // formPago are ignored. If none of them holds a positive amount, no payment is
                // recorded.
                for (int i = 0; i < 3; i++)
                {
                    switch (i)
                    {
                        case 0:
                            iTipoPago = "02";//efectivo
                            tipo_pago = "Efectivo            ";
                            break;
                        case 1:
                            iTipoPago = "05";//cheque
                            tipo_pago = "Cheque              ";
                            break;
                        case 2:
                            iTipoPago = "09";//Tarjeta Electronica
                            tipo_pago = "Tarjeta             ";
                            break;
                    }

                    // Each value must parse as a decimal in the current culture, or decimal.Parse
                    // throws.
                    if (formPago.ContainsKey(iTipoPago) && (formPago[iTipoPago] != null) && decimal.Parse(formPago[iTipoPago]) > 0)
                    {
                        Smonto = devolverCantidadEnString(Convert.ToDecimal(formPago[iTipoPago]), 2);
                        pagos |= objElepos.PagoCF(Smonto, tipo_pago, iPago);
                    }
                }
            }
            else
            {
                pagos |= objElepos.PagoCF(Smonto, tipo_pago, iPago);
            }

            retorno = objElepos.TextoNoFiscal(num_fac);
            retorno = objElepos.TextoNoFiscal(direc);
            retorno = objElepos.Cerrar();
            // Returns 1 only when the printer took every payment and the close, else 0.
            return ((pagos | retorno) == 0 ? 1 : 0);
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument doc = XDocument.Parse(direccion);
                int i = 1;
                IEnumerable<XElement> rows = doc.Element("custom").Descendants("I700").Descendants("linea");
                foreach (XElement x in rows)
                {
                    if (i == 1) cliente = x.Value;
                    else if (i == 2) rif = x.Value;
                    i++;
                }
            }

            montoE = 0;
            montoG = 0;
            montoR = 0;
            montoA = 0;
            string tipo = "2";
            string Smonto_descuento = string.Empty;
            // fechafact must be at least 16 characters, with the date in characters 0 to 9 and the
            // time in characters 11 to 15, or Substring throws.
            string fecha = fechafact.Substring(0, 10);
            string hora = fechafact.Substring(11, 5);
            // A tipo of "2" together with the original invoice number, serial, date and time marks
            // this as a credit note against that invoice.
            retorno = objElepos.AbrirCF(cliente, rif, tipo, Nfact_profit, serial, fecha, hora, 40);

            //Se envia un comentario con la factura de afectada
            string linea = "Fact. Orig: " + Nfact_profit;
            retorno = objElepos.TextoNoFiscal(linea);
            linea = "----------------------------------------";
            retorno = objElepos.TextoNoFiscal(linea);

            // Only the status of the last text line is returned, so a failure to open the credit
            // note itself is not reported here.
            return (retorno == 0 ? true : false); //retorno igual a cero la operación se realizó con éxito
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit,
            string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }


        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string Scantidad = devolverCantidadEnString(cantidad, 3);
            string Sprecio = devolverCantidadEnString(precio, 2);
            string S1 = "0";

            // Unlike the other item methods, descriptions are cut to 20 characters rather than 19.
            retorno = objElepos.Item(descripcion.Length > 20 ? descripcion.Substring(0, 20) : descripcion, Scantidad, Sprecio, devolverTasa(tasa), S1, 40);

            return (retorno == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito
        }

        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            uint globales = 0;
            if (descuento > 0)
            {
                //Calculo del descuento en cada tasa segun porcentaje ingresado
                decimal descuentoE = Math.Round((montoE * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                decimal descuentoG = Math.Round((montoG * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                decimal descuentoR = Math.Round((montoR * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                decimal descuentoA = Math.Round((montoA * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                decimal descuentoP = Math.Round((montoP * descuento) / 100, 2, MidpointRounding.AwayFromZero);
                string descrip_descuento = "Descuento Global";
                string SmontoE_descuento = devolverCantidadEnString(descuentoE, 2);
                string SmontoG_descuento = devolverCantidadEnString(descuentoG, 2);
                string SmontoR_descuento = devolverCantidadEnString(descuentoR, 2);
                string SmontoA_descuento = devolverCantidadEnString(descuentoA, 2);
                string SmontoP_descuento = devolverCantidadEnString(descuentoP, 2);
                globales |= objElepos.DescuentoCF(descrip_descuento, SmontoE_descuento, SmontoG_descuento, SmontoR_descuento, SmontoA_descuento, SmontoP_descuento);
            }

            if (recargo > 0)
            {
                //Calculo del recargo en cada tasa segun porcentaje ingresado
                decimal recargoE = Math.Round((montoE * recargo) / 100, 2, MidpointRounding.AwayFromZero);
                decimal recargoG = Math.Round((montoG * recargo) / 100, 2, MidpointRounding.AwayFromZero);
                decimal recargoR = Math.Round((montoR * recargo) / 100, 2, MidpointRounding.AwayFromZero);
                decimal recargoA = Math.Round((montoA * recargo) / 100, 2, MidpointRounding.AwayFromZero);
                decimal recargoP = Math.Round((montoP * recargo) / 100, 2, MidpointRounding.AwayFromZero);

                string descrip_recargo = "Recargo Global";
                string SmontoE_recargo = devolverCantidadEnString(recargoE, 2);
                string SmontoG_recargo = devolverCantidadEnString(recargoG, 2);
                string SmontoR_recargo = devolverCantidadEnString(recargoR, 2);
                string SmontoA_recargo = devolverCantidadEnString(recargoA, 2);
                string SmontoP_recargo = devolverCantidadEnString(recargoP, 2);
                globales |= objElepos.RecargoCF(descrip_recargo, SmontoE_recargo, SmontoG_recargo, SmontoR_recargo, SmontoA_recargo, SmontoP_recargo);
            }
            retorno = objElepos.Subtotal();
            return ((globales | retorno) == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito

        }

        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno,
            string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direcci\u00A2n : " + direc;
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;

            retorno = objElepos.TextoNoFiscal(direc);
            retorno = objElepos.TextoNoFiscal(telef);
            retorno = objElepos.TextoNoFiscal(num_fac);

            retorno = objElepos.Cerrar();
            return (retorno == 0 ? true : false);
        }

        private string devolverTasa(string tasa)
        {
            decimal retval;
            string tasaS = string.Empty;
            if (decimal.TryParse(tasa, out retval))
            {
                // Maps a percentage to the printer's rate slot: 12 or 16 go to "1", 8 to "2", 10,
                // 22 or 31 to "3", and any other number to "0", the exempt slot. Text that does
                // not parse as a number returns an empty string, and sumaDeMontos then adds
                // nothing for that line.
                if (retval == 12 || retval == 16) tasaS = "1"; else if (retval == 8) tasaS = "2"; else if (retval == 10 || retval == 22 || retval == 31) tasaS = "3"; else tasaS = "0";//Exenta
            }

            return tasaS;
        }
        private void sumaDeMontos(decimal monto, string tasa, string tipo)
        {
            string tasaS = tasa;

            // Keeps one running total per rate slot (tasa is the slot the line was printed with),
            // which the global discount and surcharge are later split across. Slot "4" is never
            // produced by devolverTasa or by the TASA command, so montoP only changes if code
            // outside this method sets it. A tipo of "F" adds the amount and any other value
            // subtracts it.
            switch (tasaS)
            {
                case "0": this.montoE = (tipo == "F") ? this.montoE + monto : this.montoE - monto; break;
                case "1": this.montoG = (tipo == "F") ? this.montoG + monto : this.montoG - monto; break;
                case "2": this.montoR = (tipo == "F") ? this.montoR + monto : this.montoR - monto; break;
                case "3": this.montoA = (tipo == "F") ? this.montoA + monto : this.montoA - monto; break;
                case "4": this.montoP = (tipo == "F") ? this.montoP + monto : this.montoP - monto; break;
            }
        }

        //Lo que hace es solo tomar la parte entera, la decimal la mueve según los decimales indicados y obtiene la parte decimal
        private string devolverCantidadEnString(decimal valor, int decimales)
        {
            long vals = 0;
            int val2 = 0;

            //Se redondea el valor a dos decimales (tres si así se indica), esto es porque a pesar de enviarse decimal,
            //al ser comparado con la parte entera, el resultado es muy especifico a pesar de redondear antes de aqui.
             valor = Math.Round(valor, decimales == 3 ? 3 : 2);
             vals =(long)decimal.Truncate(valor); //Se envía la parte entera de la variable entrante
             int multiplicador = decimales == 2 ? 100 : 1000;
             // The fractional digits kept are those of the round above, two or three, scaled by 100
             // or 1000: for 3 decimals 1.25 becomes "1250" and 1.234 becomes "1234". The sign is
             // carried only by the integer part, so a value between -1 and 0 loses its minus sign:
             // -0.5 gives "0" plus a negative field.
             val2 = (int)decimal.Truncate((valor - vals) * multiplicador);//Se envía la parte decimal en Entero
            string resultadoFinal;
            resultadoFinal = vals.ToString();
            if (decimales == 2) resultadoFinal += string.Format("{0:00}", val2);
            if (decimales == 3) resultadoFinal += string.Format("{0:000}", val2);  
            return resultadoFinal;
        }

        public override bool ReporteX()
        {
            string P = "X";
            retorno = objElepos.ReporteX();
            return (retorno == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito
        }

        public override bool ReporteZ()
        {
            string P = "Z";
            retorno = objElepos.ReporteZ();
            // Pauses for 15 seconds after the Z report, blocking the calling thread, before
            // returning.
            System.Threading.Thread.Sleep(15000);
            return (retorno == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito
        }

        public override bool ManejaComentarioFinal()
        {
            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1; //El valor 1 corresponde con , El comentario al final de la factura por medio de Comentario De Renglon
        }

        public override bool ErrorEstatus()
        {
            throw new NotImplementedException();
        }

        public override bool AbreDocumentoNOFiscal()
        {
            retorno = objElepos.AbrirDNF();
            return (retorno == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito
        }

        public override bool LimpiaBuffer()
        {
            return true;
        }

        public override bool AnularFactura()
        {
            retorno = objElepos.Cancelar();
            return (retorno == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito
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
            retorno = objElepos.TextoNoFiscal(linea);
            return (retorno == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            retorno = objElepos.CerrarDNF();
            return (retorno == 0 ? true : false);//retorno igual a cero la operación se realizó con éxito
        }

        public override string UltimoZ()
        {
            try
            {
                string reporteZ = string.Empty;
                // The report is read into RetornoMF, and the string argument is not used for the
                // result.
                retorno = objElepos.ObtenerReporteMf(reporteZ);
                return (Convert.ToString(objElepos.RetornoMF.uiUltNumZ)).Trim();
            }
            catch (Exception e)
            {
                return null;
            }
        }

        public override string UltimaFactura()
        {
            try
            {
                retorno = objElepos.ObtenerContadores();
                uint temp = objElepos.RetornoContadores.uiUltFacturaAbierta;
                return (temp.ToString()).Trim();
            }
            catch (Exception e)
            {
                return null;
            }
        }

        public override string UltimaNC()
        {
            try
            {
                retorno = objElepos.ObtenerContadores();
                uint temp = objElepos.RetornoContadores.uiUltNCAbierta;
                return (temp.ToString()).Trim();
            }
            catch (Exception e)
            {
                return null;
            }
        }
        public override string SerialImpre()
        {
            try
            {
                retorno = objElepos.ObtenerReporteInformativo();
                // A missing serial comes back as a row of question marks rather than null, so
                // callers always get text unless an exception occurs.
                return (objElepos.RetornoMI.sSerial == null) ? "??????????" : objElepos.RetornoMI.sSerial;
            }
            catch (Exception e)
            {
                return null;
            }
        }

        public override bool ProbarConexion()
        {
            try
            {
                retorno = objElepos.ObtenerReporteInformativo();
                // A reply without a serial number counts as no connection.
                return string.IsNullOrEmpty(objElepos.RetornoMI.sSerial) ? false : true;
            }
            catch (Exception)
            {
                throw new Exception("No se pudo establecer conexión con la Impresora Fiscal");
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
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
            // A <custom> block prints every <linea> element under custom/P700. Otherwise, each
            // non-empty field prints on its own line, in a fixed order. num_fac is never printed
            // here, and a null field also reaches TextoNoFiscal.
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument doc = XDocument.Parse(comentario);
                IEnumerable<XElement> rows = doc.Element("custom").Descendants("P700").Descendants("linea");

                foreach (XElement x in rows)
                {
                    string linea = x.Value;
                    retorno = objElepos.TextoNoFiscal(linea);
                }
            }
            else
            {
                string linea = string.Empty;

                if (comentario != string.Empty)
                {
                    linea = comentario;
                    retorno = objElepos.TextoNoFiscal(linea);
                }

                if (vendedor != string.Empty)
                {
                    linea = vendedor;
                    retorno = objElepos.TextoNoFiscal(linea);
                }

                if (turno != string.Empty)
                {
                    linea = turno;
                    retorno = objElepos.TextoNoFiscal(linea);
                }

                if (caja != string.Empty)
                {
                    linea = caja;
                    retorno = objElepos.TextoNoFiscal(linea);
                }

                if (sucursal != string.Empty)
                {
                    linea = sucursal;
                    retorno = objElepos.TextoNoFiscal(linea);
                }

                if (supervisor != string.Empty)
                {
                    linea = supervisor;
                    retorno = objElepos.TextoNoFiscal(linea);
                }

                if (items != string.Empty)
                {
                    linea = items;
                    retorno = objElepos.TextoNoFiscal(linea);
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
            return "";
        }
    }
}
