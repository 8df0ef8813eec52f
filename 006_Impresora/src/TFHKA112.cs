/*
 * Drives a fiscal printer by turning invoice, credit-note and non-fiscal document data into text
 * commands sent through the static Tfhka link Mi_Enlace. A sale normally runs header
 * (EncabezadoFactura, which reopens the port), then item lines (RenglonesFactura), then the net
 * global discount or surcharge (CierreFacturaParcial), then CierreFacturaFinal. Returns follow the
 * same path with EncabezadoDevolucion, RenglonesDevolucion and CierreDevolucion. Each command's
 * result is stored in the shared port_status, and failures are turned into exceptions whose text
 * ObtenerError builds from the printer's status. Queries for the last Z, invoice, credit note and
 * serial upload a status report to nombre.txt and read fixed character offsets from its first
 * line.
 */
using System;
using System.Collections.Generic;
using TFHKADIR;
using System.IO;
using System.Xml.Linq;
using System.Linq;
using System.Xml;

namespace Impresora
{
    /// <summary>
    /// Every operation builds a command in lcadena and sends it with Mi_Enlace.SendCmd; nothing is
    /// queued locally, so the caller's order of calls is the order the printer receives commands.
    /// </summary>
    public class TFHKA112 : Impresora
    {
        /// <summary>
        /// Port name used whenever a method closes and reopens the link, so each instance
        /// reconnects to its own port even though the link object is shared.
        /// </summary>
        private string puertoImpresora;        
        /// <summary>
        /// Scratch buffer for the command being built; every sending method overwrites it.
        /// </summary>
        public string lcadena;
        public string lcadena2;
        public string lcadena3;
        /// <summary>
        /// Result of the most recent SendCmd or UploadReportCmd assigned here. Methods that send
        /// several commands return only the last assigned value, and a method that sends nothing
        /// returns whatever an earlier call left.
        /// </summary>
        public bool port_status;
        /// <summary>
        /// Static, so all instances share one link; each constructor replaces it. A second instance
        /// built for another port redirects the first one too, except in methods that call
        /// OpenFpctrl with their own PuertoImpresora.
        /// </summary>
        public static Tfhka Mi_Enlace;

        /// <summary>
        /// Chains to the port constructor with COM1.
        /// </summary>
        public TFHKA112()
            : this("COM1")
        { }

        public TFHKA112(string puerto)
        {
            PuertoImpresora = puerto;
            Mi_Enlace = new Tfhka(puerto);
        }

        public override short LargoComentReng
        {
            get
            {
                // Maximum characters per comment line reported to callers; RenglonesComentario
                // does not cut longer text itself.
                return 40;
            }
            

        }
    
        public string PuertoImpresora
        {
            get { return puertoImpresora; }
            set { puertoImpresora = value; }
        }

        public override string Modelo()
        {
            return "TFHKVENHKA112";
        }

        #region funciones privadas

        /// <summary>
        /// Opens the printer session and prints the customer block, either as fixed labelled lines
        /// or as free lines taken from XML passed in direccion.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                // Close then open, so the header always starts on a freshly opened port for this
                // instance's PuertoImpresora, whatever state or port the shared link had before.
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);
                
                // AbrirGaveta sends no command and returns true.
                AbrirGaveta();

                // The marker test ignores case; anything without "<custom>" is printed as a plain
                // address.
                if (!direccion.ToLower().Contains("<custom>"))
                {
                    // Fixed lines use numbers 01, 02, 03, 05 and 06. Each SendCmd overwrites
                    // port_status, so only the result of the last line is checked after the block.
                    lcadena = "i01Cliente: " + cliente;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                
                    lcadena = "i02C.I./R.I.F. : " + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i03" + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i05Tlf: " + telefono;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i06Número: " + Nfact_profit;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                }
                else
                {
                    // The text must parse as XML with a root element named exactly "custom";
                    // otherwise Parse throws or Element returns null, and either exception is
                    // caught below and replaced with the printer status text.
                    XDocument doc = System.Xml.Linq.XDocument.Parse(direccion);
                    int cont = 1;
                    // Takes every "linea" element under any I100 element; only when there are none
                    // does it fall back to I101.
                    var lineas = System.Xml.Linq.Extensions.Descendants(doc.Element("custom").Descendants("I100"), "linea");

                    if (lineas.Count() == 0)
                        lineas = System.Xml.Linq.Extensions.Descendants(doc.Element("custom").Descendants("I101"), "linea");


                    foreach (var item in lineas)
                    {
                        // Format "0#" gives two digits at least: 1 becomes "01", 12 stays "12",
                        // 100 becomes "100". Custom lines are numbered in order from 01 with no
                        // gaps.
                        lcadena = "i" + cont.ToString("0#") + item.Value;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        cont++;
                    }
                }

            }
            catch (Exception)
            {
                // Any exception, whether from XML parsing or from the link, is replaced by the
                // printer's decoded state and error; the original message is not kept.
                throw new Exception(ObtenerError());
            }

            // A false result from the last command sent also becomes an exception carrying the
            // status text.
            if (!port_status)
                throw new Exception(ObtenerError());

            return port_status;
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        public override bool ReporteZ()
        {
            // The command's exceptions are rewrapped with only their message; the 3000 ms pause
            // runs even when port_status is false.
            try
            {
                //Es un reporte de cierre de la maquina
                port_status = Mi_Enlace.SendCmd("I0Z");
                

                System.Threading.Thread.Sleep(3000);

                return port_status;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        public override bool ReporteX()
        {
            // Unlike the Z report, there is no pause and no exception on failure; false is
            // returned as is.
            port_status = Mi_Enlace.SendCmd("I0X");
            return port_status;
        }

        /// <summary>
        /// Sends one sale item as a single fixed-width command: a tax-rate prefix, a 10-digit
        /// price, an 8-digit quantity and a 36-character description, followed by a separate
        /// discount command when descuento is positive.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuentom, Dictionary<string, string> ComandoAux)
        {

            string cant_progra = "00000000";

            string _smontobase = "0000000000";
            decimal _imontobase = 0;
            double _IVA = 0;

            string descuentoTotal = "0000";

            int porceCant = 0;
            int restCant = 0;
            int porcePrec = 0;
            int restPrec = 0;
            string cantidadComp = string.Empty;
            string precioComp = string.Empty;

            // ComandoAux must not be null. When it has entries it must contain "TASA", or a
            // KeyNotFoundException is thrown; that value becomes the prefix verbatim and tasa is
            // ignored.
            if(ComandoAux.Count>0)
            {
                lcadena = ComandoAux["TASA"].ToString();
            }
            else
            {
                decimal tasaPorc;

                // TryParse uses the current culture. Rates 12 and 16 share the "!" prefix, 8 maps
                // to a double quote, 22 to "#", and any other number, including 0, to a space.
                if (decimal.TryParse(tasa, out tasaPorc))
                {
                    if (tasaPorc == 12 || tasaPorc == 16)
                        lcadena = "!";
                    else if (tasaPorc == 8)
                        lcadena = "\"";
                    else if (tasaPorc == 22)
                        lcadena = "#";
                    else
                        lcadena = " ";
                }
                else if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                {
                    // A tasa that is already one of the three prefix characters is passed through
                    // after trimming.
                    lcadena = tasa.Trim();                
                }
                else 
                {
                    // Text that is neither a number nor a known prefix gets the same space prefix
                    // as an unlisted rate.
                    lcadena = " ";
                }
            }
                       
            // Quantity splits into whole units and thousandths, both truncated: 2.5 gives 2 and
            // 500, so "00002500"; 1.2345 gives "00001234" with the fourth decimal dropped, not
            // rounded.
            porceCant = (int)decimal.Truncate(cantidad);
            restCant = (int)decimal.Truncate((cantidad - porceCant) * 1000);

            cantidadComp = String.Format("{0:00000}", porceCant);
            cantidadComp += String.Format("{0:000}", restCant);

            // Price splits into units and hundredths, truncated: 12.345 gives 12 and 34, so
            // "0000001234". Values with more than eight integer digits widen the field rather than
            // being cut.
            porcePrec = (int)decimal.Truncate(precio);
            restPrec = (int)decimal.Truncate((precio - porcePrec) * 100);

            precioComp = String.Format("{0:00000000}", porcePrec);
            precioComp += String.Format("{0:00}", restPrec);

            

            _imontobase = cantidad * 1000;

            cant_progra += _imontobase.ToString();
            _smontobase += _IVA.ToString();

            // Padding to 37 and then cutting to 36 makes the description exactly 36 characters for
            // any input: "Pan" becomes "Pan" plus 33 spaces, and longer text is cut at 36.
            descripcion = descripcion.Trim().PadRight(37, ' ');

            // With prefix "!", price 12.345, quantity 2.5 and "Pan", the command is "!" +
            // "0000001234" + "00002500" + "Pan" padded to 36.
            lcadena = lcadena + precioComp + cantidadComp + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);

            // The line discount goes out as its own command right after the item. Integer part and
            // hundredths are written as two plus two digits: 5.5 gives "p-0550"; 100 or more gives
            // a three-digit integer part and a longer command.
            if (descuento > 0)
            {
                porceCant = (int)decimal.Truncate(descuento);
                restCant = (int)decimal.Truncate((descuento - porceCant) * 100);

                cantidadComp = String.Format("{0:00}", porceCant);
                cantidadComp += String.Format("{0:00}", restCant);

                descuento = descuento * 100;
                descuentoTotal = descuento.ToString();
                descuentoTotal = "0000" + descuentoTotal;

                lcadena = "p-";
                lcadena += cantidadComp;
                         
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            
            return port_status;
        }

        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Delegates with an empty footer, like CierreFacturaParcial.
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, String.Empty); 
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, String.Empty);
        }

        /// <summary>
        /// Sends "3", then the net of recargo and descuento as one "p+" or "p-" command, optional
        /// footer lines, and finally "w".
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int porceCant = 0;
            int restCant = 0;
            string descRecarguito = "0000";
            string descRecargoTotal = string.Empty;

            // The "3" command and the adjustment are sent only when at least one of the two
            // amounts is positive; with both zero the method goes straight to the footer check.
            if (descuento > 0 || recargo > 0)
            {
                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);

                // The two amounts are netted: recargo 3 and descuento 5 give "p-" with 2, sent as
                // "p-0200"; equal positive amounts give "p-0000".
                if (recargo > descuento)
                {
                    lcadena = "p+";
                    recargo = recargo - descuento;
                }
                else
                {
                    lcadena = "p-";
                    recargo = descuento - recargo;
                }

                porceCant = (int)decimal.Truncate(recargo);
                restCant = (int)decimal.Truncate((recargo - porceCant) * 100);

                descRecargoTotal = String.Format("{0:00}", porceCant);
                descRecargoTotal += String.Format("{0:00}", restCant);

                recargo *= 100;
                descRecarguito = recargo.ToString();
                descRecarguito = "0000" + descRecarguito;
                lcadena += descRecargoTotal;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            // The footer lines are added only for this exact, case-sensitive text.
            if (MensajeFooter.Equals("DECRETO3085"))
            {
                lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";               
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            // The result of "w" is not stored, so the return value is the status of the previous
            // command, or a stale value from an earlier method if nothing above was sent.
            lcadena = "w";
            Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Returns 1 when the printer accepts the closing command; otherwise throws with the
        /// printer's decoded state and error.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            lcadena = "101";
            port_status = Mi_Enlace.SendCmd(lcadena);
            if (!port_status)
                throw new Exception(ObtenerError());

            return 1;
        }

        /// <summary>
        /// Returns true when the printer accepts the closing command; otherwise throws with the
        /// printer's decoded state and error.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            // This result is overwritten by the next command; only the status of the fixed second
            // command decides whether an exception is thrown.
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);


            lcadena = "f01000000000000";
            port_status = Mi_Enlace.SendCmd(lcadena);
            if (!port_status)
                throw new Exception(ObtenerError());

            
            return true;
        }

        public string quita(string cadena)
        {
            string temp = string.Empty;

            return temp;

        }

        #endregion

        public override string Modelo2()
        {
            // Returns the text "True" or "False" from the fixed command's result, not a model
            // name.
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status.ToString();


        }
        /// <summary>
        /// Return-document header. Unlike EncabezadoFactura it has no try/catch, so exceptions
        /// reach the caller unchanged, and a false status is returned instead of thrown.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, 
                                                  string Nfact_profit,string fechafact, string serial, string Ndevol)
        {
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(PuertoImpresora);



             if (!direccion.ToLower().Contains("<custom>"))
            {
                lcadena = "i01Cliente: " + cliente;
                port_status = Mi_Enlace.SendCmd(lcadena);
                
                lcadena = "i02C.I./R.I.F. : " + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);

                // The plain address line is labelled "Dirc: ", which the invoice header does not
                // add.
                lcadena = "i03Dirc: " + direccion;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i05Tlf: " + telefono;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i07Serial: " + serial.Trim() + " Fact: " + Nfact_profit.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                // fechafact needs at least ten characters; the first ten are followed by a space
                // and the rest. Shorter text throws ArgumentOutOfRangeException before anything is
                // sent.
                lcadena = "i08Fecha/Hora: " + fechafact.Substring(0, 10) + " " +
                        fechafact.Substring(10, fechafact.Length - 10) +
                        " Dev: " + Ndevol.Trim();
                
                
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            else
            {
                // Same XML rules as the invoice header, but parse errors or a missing "custom"
                // root are not caught here.
                XDocument doc = System.Xml.Linq.XDocument.Parse(direccion);
                int cont = 1;
                var lineas = System.Xml.Linq.Extensions.Descendants(doc.Element("custom").Descendants("I100"), "linea");

                if (lineas.Count() == 0)
                    lineas = System.Xml.Linq.Extensions.Descendants(doc.Element("custom").Descendants("I101"), "linea");


                foreach (var item in lineas)
                {
                    lcadena = "i" + cont.ToString("0#") + item.Value;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    cont++;
                }
            }

            return port_status;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono,
                                                  string Nfact_profit, string fechafact, string serial,
                                                  string Ndevol, string tipo,
                                                  string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Builds a return item with the same price, quantity and description layout as
        /// RenglonesFactura; only the tax prefixes differ.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string cant_progra = "00000000";

            string _smontobase = "0000000000";
            decimal _imontobase = 0;
            double _IVA = 0;

            string descuentoTotal = "0000";

            
            int porceCant = 0;
            int restCant = 0;
            int porcePrec = 0;
            int restPrec = 0;
            string cantidadComp = string.Empty;
            string precioComp = string.Empty;

            if(ComandoAux.Count>0)
            {
                lcadena = ComandoAux["TASA"].ToString();
            }
            else
            {
                decimal tasaPorc;

                // The prefixes here are two characters, so the command is one character longer
                // than a sale item; rates 12 and 16 again share "d1", and unlisted rates use "d0".
                if (decimal.TryParse(tasa, out tasaPorc))
                {
                    if (tasaPorc == 12 || tasaPorc == 16)
                        lcadena = "d1";
                    else if (tasaPorc == 8)
                        lcadena = "d2";
                    else if (tasaPorc == 22)
                        lcadena = "d3";
                    else
                        lcadena = "d0";
                }
                else if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
                {
                    // Input that is already "d1", "d2" or "d3" is accepted after trimming.
                    lcadena = tasa.Trim();                
                }
                else 
                {
                    lcadena = "d0";
                }
            }

            porceCant = (int)decimal.Truncate(cantidad);
            restCant = (int)decimal.Truncate((cantidad - porceCant) * 1000);

            cantidadComp = String.Format("{0:00000}", porceCant);
            cantidadComp += String.Format("{0:000}", restCant);

            porcePrec = (int)decimal.Truncate(precio);
            restPrec = (int)decimal.Truncate((precio - porcePrec) * 100);

            precioComp = String.Format("{0:00000000}", porcePrec);
            precioComp += String.Format("{0:00}", restPrec);



            _imontobase = cantidad * 1000;

            cant_progra += _imontobase.ToString();
            _smontobase += _IVA.ToString();

            descripcion = descripcion.Trim().PadRight(37, ' ');

            lcadena = lcadena + precioComp + cantidadComp + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);

            // The discount follows the same "p-" encoding as the sale item: 5.5 gives "p-0550".
            if (descuento > 0)
            {
                porceCant = (int)decimal.Truncate(descuento);
                restCant = (int)decimal.Truncate((descuento - porceCant) * 100);

                cantidadComp = String.Format("{0:00}", porceCant);
                cantidadComp += String.Format("{0:00}", restCant);

                descuento = descuento * 100;
                descuentoTotal = descuento.ToString();
                descuentoTotal = "0000" + descuentoTotal;

                lcadena = "p-";
                lcadena += cantidadComp;

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Sends a single returned item with its own prefix set and no discount command, even when
        /// descuento is positive.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {

            string cant_progra = "00000000";

            string _smontobase = "0000000000";
            decimal _imontobase = 0;
            double _IVA = 0;

            int porceCant = 0;
            int restCant = 0;
            int porcePrec = 0;
            int restPrec = 0;
            string cantidadComp = string.Empty;
            string precioComp = string.Empty;
            lcadena = string.Empty;

            // Convert.ToDecimal throws FormatException on non-numeric text; a null string converts
            // to 0 and takes the default prefix.
            decimal tasaPorc = Convert.ToDecimal(tasa);

            if (tasaPorc == 12 || tasaPorc == 16)
                lcadena = "¡";
            else if (tasaPorc == 8)
                lcadena = "¢";
            else if (tasaPorc == 22)
                lcadena = "£";
            else
                lcadena = lcadena + (char)(Convert.ToInt32("A0", 16));

            // A negative quantity is made positive before encoding; the price keeps its sign.
            if (cantidad < 0)
                cantidad *= -1;

            porceCant = (int)decimal.Truncate(cantidad);
            restCant = (int)decimal.Truncate((cantidad - porceCant) * 1000);

            cantidadComp = String.Format("{0:00000}", porceCant);
            cantidadComp += String.Format("{0:000}", restCant);

            porcePrec = (int)decimal.Truncate(precio);
            restPrec = (int)decimal.Truncate((precio - porcePrec) * 100);

            precioComp = String.Format("{0:00000000}", porcePrec);
            precioComp += String.Format("{0:00}", restPrec);

            
            _imontobase = cantidad * 1000;

            cant_progra += _imontobase.ToString();
            _smontobase += _IVA.ToString();

            descripcion = descripcion.Trim().PadRight(37, ' ');

            lcadena = lcadena + precioComp + cantidadComp + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override bool LimpiaBuffer()
        {
            //Habilita impresora:
            lcadena = "e";
            // Sends "e" and returns its result with no exception on failure.
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override bool AnularFactura()
        {
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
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
            return false;
        }

        /// <summary>
        /// Non-fiscal text is sent as an opening "800" line, further "800" lines from
        /// RenglonDocumentoNOFiscal, and a closing "810" line from CierreDocumentoNOFiscal, in that
        /// order.
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            lcadena = "800Documento No Fiscal";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            lcadena = "800" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override string UltimoZ()
        {
            // The report is written to nombre.txt in the current working directory; each of the
            // four query methods overwrites the same file and reads only its first line.
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());

            using (StreamReader fr = new StreamReader("nombre.txt"))
            {
                string line = null;

                // Every "S" is removed before slicing, so offsets count from the shortened line:
                // four characters from index 46. A line that is too short throws
                // ArgumentOutOfRangeException.
                line = fr.ReadLine().Replace("S", "");
                return line.Substring(46, 4);
            }
        }

        public override string UltimaFactura()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());

            using (StreamReader fr = new StreamReader("nombre.txt"))
            {
                string line = null;

                line = fr.ReadLine().Replace("S", "");
                // Eight characters from index 20 of the line after the "S" characters are removed.
                return line.Substring(20, 8);
            }
        }

        public override string UltimaNC()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());

            using (StreamReader fr = new StreamReader("nombre.txt"))
            {
                string line = null;

                line = fr.ReadLine();
                
                // Here the offset applies to the raw line, and "S" is removed only from the eight
                // characters taken from index 87.
                return line.Substring(87, 8).Replace("S", "");
            }
        }
        
        public override string SerialImpre()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            
            using (StreamReader fr = new StreamReader("nombre.txt"))
            {
                string line = null;

                line = fr.ReadLine().Replace("S", "");
                // Ten characters from index 65 of the line after the "S" characters are removed.
                return line.Substring(65, 10);
            }
        }

        /// <summary>
        /// Reopens the port for this instance and asks the link whether the printer answers.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);
                return Mi_Enlace.CheckFprinter();
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, built one character at a time. A length above
        /// the string's length returns the whole string, zero or less returns empty, and a null
        /// string throws.
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string sSubCadena = String.Empty;

            //Si la longitud es mayor que los caracteres de la cadena
            //entonces devolver toda la cadena
            if (iLongitud > sCadena.Length)
            {
                return sCadena;
            }
            else
            {
                for (int i = 0; i < iLongitud; i++)
                {
                    sSubCadena += sCadena[i].ToString();
                }
                return sSubCadena;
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
                        
            // The text is prefixed with "@"; the method returns true whatever port_status becomes.
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        public override bool ManejaComentario()
        {            
            return true;
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Nets discount and surcharge like CierreFacturaParcialInterno: recargo 3 and descuento 5
        /// send "3" and then "p-0200". There is no footer and no "w". With both amounts zero
        /// nothing is sent, and the stale port_status is returned.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {

            string descuentoTotal = "0000";
            int porceCant = 0;
            int restCant = 0;
            string strDescuento = string.Empty;

            if (descuento > 0 || recargo > 0)
            {
                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);

                if (recargo > descuento)
                {
                    lcadena = "p+";
                    recargo = recargo - descuento;
                }
                else
                {
                    lcadena = "p-";
                    recargo = descuento - recargo;
                }

                porceCant = (int)decimal.Truncate(recargo);
                restCant = (int)decimal.Truncate((recargo - porceCant) * 100);

                strDescuento = String.Format("{0:00}", porceCant);
                strDescuento += String.Format("{0:00}", restCant);

                recargo = recargo * 100;
                descuentoTotal = recargo.ToString();
                descuentoTotal = "0000" + descuentoTotal;
                lcadena += strDescuento;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Reads the printer status and turns its state and error codes into readable text for
        /// exception messages.
        /// </summary>
        private string ObtenerError()
        {
            //Dictionary para entregar la explicación del Estado de la Impresora.
            Dictionary<string, string> EstadoImpresora = new Dictionary<string, string>() 
                {
                    {"00", "Status Desconocido"},
                    {"01", "En Modo Prueba y en Espera"},
                    {"02", "En Modo Prueba y Emisión de Documentos Fiscales"},
                    {"03", "En Modo Prueba y Emisión de Documentos No Fiscales"},
                    {"04", "En Modo Fiscal y en Espera"},
                    {"05", "En Modo Fiscal y Emisión de Documentos Fiscales"},
                    {"06", "En Modo Fiscal y Emisión de Documentos No Fiscales"},
                    {"07", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Espera"},
                    {"08", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                    {"09", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"},
                    {"10", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Espera"},
                    {"11", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                    {"12", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"}

                };

            //Dictionary para entregar la explicación del Error de la Impresora.
            Dictionary<string, string> ErrorImpresora = new Dictionary<string, string>() 
                {
	                {"00", "No hay Error"},
	                {"01", "Fin en la Entrega de papel"}, 
	                {"02", "Error de índole Mecánico en la entrega de Papel"},
	                {"03", "Fin en la Entrega de papel y Error Mecánico"},
	                {"80", "Comando Invalido / Valor Invalido"},
	                {"84", "Tasa Invalida"},
	                {"88", "No hay Asignadas Directivas"},
	                {"92", "Comando Invalido"},
	                {"96", "Error Fiscal"},
	                {"100", "Error de la Memoria Fiscal"},
	                {"108", "Memoria Fiscal llena"},
	                {"112", "Buffer Completo (Debe enviar el Comando de Reinicio)"},
	                {"128", "Error en la Comunicación"},
	                {"137", "No Hay Respuesta"},
	                {"144", "Error LRC"},
	                {"145", "Error Interno API"},
	                {"153", "Error en la Apertura del Archivo"}
                };
                        
            //Estatus
            Mi_Enlace.ReadFpStatus();

            // After trimming, the status must have at least seven characters, or Substring throws
            // ArgumentOutOfRangeException; inside EncabezadoFactura's catch that replaces the
            // original exception.
            string sError = Mi_Enlace.Status_Error.Trim();

            // The state code is the first two characters; the error code is the next five,
            // trimmed, so both two-digit codes such as "80" and three-digit codes such as "100"
            // can match the table.
            string CodigoEstado = sError.Substring(0, 2); /*0 Y 1*/
            string CodigoError = sError.Substring(2, 5).Trim(); /*2 al 6*/


            string msgEstadoImpresora = string.Empty;
            // An unknown code makes TryGetValue return null, which concatenates as empty text; the
            // raw code still appears in the message.
            EstadoImpresora.TryGetValue(CodigoEstado, out msgEstadoImpresora);

            string msgErrorImpresora = string.Empty;
            ErrorImpresora.TryGetValue(CodigoError, out msgErrorImpresora);

            // Example: state "04" and error "80" give "Estado: 04.  En Modo Fiscal y en Espera.
            // Error: 80.   Comando Invalido / Valor Invalido".
            string msgError = "Estado: " + CodigoEstado + ".  " + msgEstadoImpresora + ".  Error: " + CodigoError + ".   " + msgErrorImpresora;

            return msgError;
        }

        /// <summary>
        /// Throws ErrorStatusException with the error description when the printer reports a listed
        /// error; otherwise returns true.
        /// </summary>
        public override bool ErrorEstatus()
        {
            //Se creo para verificar el estatus de la impresora en caso de ocurrir un error

            Dictionary<string, string> ErrorImpresora = new Dictionary<string, string>() 
                {
	                {"01", "Fin en la Entrega de papel"}, 
	                {"02", "Error de índole Mecánico en la entrega de Papel"},
	                {"03", "Fin en la Entrega de papel y Error Mecánico"},
	                {"80", "Comando Invalido / Valor Invalido"},
	                {"84", "Tasa Invalida"},
	                {"88", "No hay Asignadas Directivas"},
	                {"92", "Comando Invalido"},
	                {"96", "Error Fiscal"},
	                {"100", "Error de la Memoria Fiscal"},
	                {"108", "Memoria Fiscal llena"},
	                {"112", "Buffer Completo (Debe enviar el Comando de Reinicio)"},
	                {"128", "Error en la Comunicación"},
	                {"137", "No Hay Respuesta"},
	                {"144", "Error LRC"},
	                {"145", "Error Interno API"},
	                {"153", "Error en la Apertura del Archivo"}
                };

            //Estatus
            Mi_Enlace.ReadFpStatus();

            // The error code is taken as the third space-separated token of Status_Error; fewer
            // than three tokens throws IndexOutOfRangeException. "00" is not in this table, so a
            // no-error status returns true.
            if (ErrorImpresora.Keys.Where(a => a == Mi_Enlace.Status_Error.Split(' ')[2]).Count() > 0)
                throw new ErrorStatusException(ErrorImpresora[Mi_Enlace.Status_Error.Split(' ')[2]]);
            else
                return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        public override bool ReimprimirFactura(string sNumeroFiscal)
        { 
            // Needs at least eight characters and drops the first: "F0001234" becomes "0001234",
            // sent as "RF00012340001234" with the same seven digits twice.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same slicing as ReimprimirFactura, with the "RC" command.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status; 
        }

        public override bool ReimprimeFactura()
        {
            return true;
        }

        public override bool ReimprimeNotaDeCredito()
        {
            return true;
        }
        public override bool Permite100x100DescRenglon()
        {
            return true;
        }

        public override int DecimalesCantidad()
        {
            // Three decimals matches the three fractional digits encoded in each item's quantity
            // field.
            return 3;
        }

        public override string TotalFactEnCurso()
        {
            return "";

            
        }
    }
}
