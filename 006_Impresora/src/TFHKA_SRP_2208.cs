/*
 * Drives a fiscal receipt printer through one shared Tfhka link, turning sales, returns, payments
 * and reports into the printer's text commands. A sale runs as a header (EncabezadoFactura), then
 * item lines (RenglonesFactura), then an optional net discount or surcharge
 * (CierreFacturaParcial), then payments and closing (CierreFacturaFinal); returns follow the same
 * path with the Devolucion methods. cargarConfiguracionImpresora sets the static digit counts that
 * every amount formatting call reads, so it has to run before any line or payment is sent.
 * validarTasas reads the printer's rates and tax types and compares them with the system's. The
 * link, the status snapshots and the last command result are shared state that each method
 * overwrites, and counters and the serial are read back from a status file written to "nombre.txt"
 * in the working directory.
 */
using System;
using TfhkaNet.IF.VE;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;
using Impresora;
using System.Xml.Linq;
using System.IO;

namespace Impresora
{
    /// <summary>
    /// Implements the base Impresora contract for this printer model. Every override writes to the
    /// static Mi_Enlace, so all instances share one open port.
    /// </summary>
    public class TFHKA_SRP_2208:Impresora
    {
        /// <summary>
        /// Backing field of PuertoImpresora. The header methods and ProbarConexion reuse this port
        /// name each time they close and reopen the link.
        /// </summary>
        private string puertoImpresora;
        /// <summary>
        /// Holds the result of opening the port in the constructor, and later the results of the
        /// comment-printing commands.
        /// </summary>
        private bool Respuesta = false;
        /// <summary>
        /// Text of the command being built or last sent. Methods build it in steps (prefix, then
        /// amounts, then text) before passing it to SendCmd.
        /// </summary>
        public string lcadena = string.Empty;
        public string lcadena2 = string.Empty;
        public string lcadena3 = string.Empty;
        /// <summary>
        /// Result of the most recent SendCmd. Each send overwrites it, so a method's return value
        /// reflects only its last command unless it checks earlier ones in between.
        /// </summary>
        public bool port_status;
        /// <summary>
        /// Filled by validarTasas. It maps each configured sale rate to the prefix character that
        /// RenglonesFactura accepts ('!', '"' or '#'), and maps 0.00 to a blank.
        /// </summary>
        private Dictionary<decimal, string> TasasImpuestosVenta;
        private Dictionary<decimal, string> TasasImpuestosDevoluciones;

        /// <summary>
        /// Integer and decimal digit counts passed to DecimalToStringPrint for prices, quantities,
        /// discounts and payments. They are static and start at zero until
        /// cargarConfiguracionImpresora sets them. After that they apply to every instance and
        /// every later document.
        /// </summary>
        public static int pEnteraMonto = 0;
        public static int pDecimalMonto = 0;
        public static int pEnteraCantidad = 0;
        public static int pDecimalCantidad = 0;
        public static int pEnteraDescuento = 0;
        public static int pDecimalDescuento = 0;
        public static int pEnteraFormPago = 0;
        public static int pDecimalFormPago = 0;

        /// <summary>
        /// Single printer link shared by all instances. Creating a new instance closes the current
        /// link and replaces it, so older instances then send through the new one.
        /// </summary>
        public static Tfhka Mi_Enlace; 
        /// <summary>
        /// Last status snapshots read from the printer. EstatusS3 is tested again later (flag 50
        /// decides where the comment block goes), sometimes without being refreshed, so it holds
        /// the most recent GetS3PrinterData result from any method.
        /// </summary>
        public static S1PrinterData EstatusS1;
        public static S2PrinterData EstatusS2;
        public static S3PrinterData EstatusS3;
        
        /// <summary>
        /// Uses COM1 when no port is given.
        /// </summary>
        public TFHKA_SRP_2208() :
            this("COM1")
        { }

        public TFHKA_SRP_2208(string puerto)
        {
            PuertoImpresora = puerto;

            //Instancio El Objeto
            if (Mi_Enlace != null)
                Mi_Enlace.CloseFpCtrl();
            // The old link is closed before the new Tfhka replaces it, so a port held by a
            // previous instance is released before this one opens.
            Mi_Enlace = new Tfhka();
            
            Mi_Enlace.CloseFpCtrl(); //cierra puerto de comunicacion
            // A failure to open is not thrown here. It is only recorded in Respuesta, and later
            // calls find out when their commands fail.
            Respuesta = Mi_Enlace.OpenFpCtrl(puerto);
        }

        /// <summary>
        /// 40 characters is the same width used below when the client name, address and comments
        /// are split or cut.
        /// </summary>
        public override short LargoComentReng
        {
            get
            {
                // Largo del comentario de renglon 
                return 40;
            }
        }

        public string PuertoImpresora
        {
            get { return puertoImpresora; }
            set { puertoImpresora=value;}
        }

        public override string Modelo()
        {
            return "TFHKVENSRP280-SRP812-HKA80";
        }

        /// <summary>
        /// Sends the invoice header. There are two paths: standard fields split into 40-column
        /// lines, or, when direccion contains "&lt;custom&gt;" in any letter case, free lines taken
        /// from an XML document held in direccion. Any exception is replaced by one whose message
        /// is the printer status text from ObtenerError. A false result from the last command sent
        /// is also thrown.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try 
            { 
                Mi_Enlace.CloseFpCtrl(); //cierra puerto de comunicacion
                // Reopening the port before each header means every invoice starts on a connection
                // opened with the current PuertoImpresora value.
                Mi_Enlace.OpenFpCtrl(PuertoImpresora);

                // AbrirGaveta here only returns true; no command is sent.
                AbrirGaveta();

                // ToLower makes the marker test case-insensitive, so "<CUSTOM>" also selects the
                // XML path.
                if (!direccion.ToLower().Contains("<custom>"))
                {
                    #region Formato standard
                    string Cliente1 = String.Empty;
                    string Cliente21 = String.Empty;
                    cliente = cliente.Trim();
                    // Names up to 40 characters go on one line. Longer ones are split after 39
                    // characters: a 50-character name sends 39 characters on the iS* line and the
                    // remaining 11, trimmed, on i01.
                    if (cliente.Length <= 40) { Cliente1 = cliente.Trim().Substring(0, cliente.Length); }
                    else
                    {
                        Cliente1 = cliente.Trim().Substring(0, 39);
                        Cliente21 = cliente.Trim().Substring(39, cliente.Length - Cliente1.Length).Trim();
                    }

                    lcadena = "iS*" + Cliente1;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i01" + Cliente21; //Si no hay nada tiene que mandar Vacio
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    string Direccion3 = String.Empty;
                    string Direccion4 = String.Empty;
                    direccion = direccion.Trim();
                    // The address uses the same 40/39 split. Up to 40 characters go whole on i03,
                    // and longer ones continue on i04.
                    if (direccion.Length <= 40)
                    {
                        Direccion3 = direccion.Trim().Substring(0, direccion.Length);
                    }
                    else
                    {
                        Direccion3 = direccion.Trim().Substring(0, 39);
                        Direccion4 = direccion.Trim().Substring(39, direccion.Length - Direccion3.Length).Trim();
                    }

                    lcadena = "i03" + Direccion3;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i04" + Direccion4;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i05Tlf: " + telefono; //Si no hay nada tiene que mandar Vacio
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i06Número: " + Nfact_profit; //Si no hay nada tiene que mandar Vacio
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    #endregion
                }
                else
                {
                    #region Impresión Custom
                    // The whole direccion string must be a well-formed XML document whose root is
                    // <custom>. A parse failure, or a different root (Element returns null),
                    // raises an exception that the catch below turns into the printer status
                    // message.
                    XDocument xmldata = XDocument.Parse(direccion);

                    int icount = 1;
                    // Lines are collected from <linea> elements under I100. I101 is used only when
                    // I100 yields none, so a document with both sections prints only I100.
                    var query = from c in xmldata.Element("custom").Descendants("I100").Descendants("linea")
                                select c;

                    //NO TIENE LIMITE DE LINEAS, EL ULTIMO RENGLON ES DE LOS PAGOS

                    if (query.Count() == 0)
                        query = from c in xmldata.Element("custom").Descendants("I101").Descendants("linea")
                                select c;

                    // Each line is sent as "i" plus a counter of at least two digits, starting at
                    // 01. The first three lines go out as i01, i02 and i03, and a 100th line as
                    // i100.
                    foreach (XElement itm in query)
                    {
                        lcadena = "i" + icount.ToString("0#") + itm.Value;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        icount += 1;
                    }
                    #endregion
                }
            }
            catch (Exception)
            {
                // The original exception is discarded; the caller sees only the printer's status
                // and error text.
                throw new Exception(this.ObtenerError());
            }
            // port_status holds the result of the last command sent: i06 in the standard path, or
            // the last linea in the custom path. With no custom lines at all, it still holds the
            // value from whatever was sent before.
            if(!port_status)
            {
                throw new Exception(this.ObtenerError());

            }
            return port_status;
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            //se dejó en la interface un método encabezado sobrecargado para compatibilidad con versiones
            //anteriores del profit instalado en el equipo, por el momento no se usa.
            return true;
        }

        public override bool ReporteZ()
        {
            /*
            REALIZA UN REPORTE Z
           */
            try {                
                // The same result is returned after the calling thread is blocked for 3 seconds.
                port_status = Mi_Enlace.SendCmd("I0Z");
                System.Threading.Thread.Sleep(3000);
                return port_status;

             }
            catch (Exception ex)
            { 
                // Rethrowing with only the message drops the original exception type and stack
                // trace.
                throw new Exception(ex.Message);
            }

        }
        /// <summary>
        /// Sends the X report command and returns its result directly, without a pause and without
        /// updating port_status.
        /// </summary>
        public override bool ReporteX()
        {
            return Mi_Enlace.SendCmd("I0X");
        }

        /// <summary>
        /// Sends one sale line: a tax prefix, then price, quantity, an optional product code and a
        /// 36-character description, followed by an optional per-line discount command. The prefix
        /// comes from ComandoAux when it has entries. Otherwise it comes from tasa, which must
        /// already be one of the prefix characters that validarTasas maps rates to.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio,
                                                string descripcion, string codigo, decimal descuento,
                                                decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string a = string.Empty;
            string g = string.Empty;
            int flag = 2; //0-Impuesto Exento / 1-Impuestos / 2-($, OA, Eu, MXN, CIN - Impuesto Excluido)
            // A non-numeric FLAG1 value makes Convert.ToInt32 throw FormatException.
            if (ComandoAux.ContainsKey("FLAG1")) flag = Convert.ToInt32(ComandoAux["FLAG1"].ToString());

            // When ComandoAux is not empty, the prefix comes only from its "TASA" entry. Without
            // that entry, the line goes out exempt.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA")) lcadena = ComandoAux["TASA"].ToString();
                else lcadena = " ";
                if (ComandoAux.ContainsKey("FLAG1")) flag = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else
            {
                // With an empty ComandoAux, FLAG1 cannot have been read, so flag stays 2. Any tasa
                // other than the three prefix characters therefore ends up as a blank prefix.
                if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                {
                    lcadena = tasa.Trim();
                }
                else
                {
                    if (flag == 0)
                        lcadena = " ";
                    else if (flag == 1)
                        lcadena = "!";
                    else if (flag == 2)
                        lcadena = " ";
                }
            }
            

            // Price and quantity use the digit counts from cargarConfiguracionImpresora. With the
            // default settings the price gets 8 integer and 2 decimal digits, and the quantity
            // gets 5 and 3.
            g = this.DecimalToStringPrint(precio
                                            , pEnteraMonto
                                            , pDecimalMonto);
            
            a = this.DecimalToStringPrint(cantidad
                                            , pEnteraCantidad
                                            , pDecimalCantidad);

            // When a code is present it is padded to 44 columns; a code longer than 44 characters
            // is sent whole. An empty or null code adds nothing, so the description follows the
            // quantity directly.
            string codigoProducto = (!String.IsNullOrEmpty(codigo)) ? codigo.Trim().PadRight(44, ' ') : String.Empty;
            // Padding to 37 and then cutting to 36 always yields exactly 36 characters. For
            // example, "Pan" becomes "Pan" plus 33 spaces, and a 50-character description is cut
            // to its first 36.
            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + g + a + codigoProducto + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            // A line discount is sent as a separate p- command right after its line. It is
            // formatted with the discount digit counts, 2 and 2 by default.
            if (descuento > 0)
            {
                a = this.DecimalToStringPrint(descuento
                                                , pEnteraDescuento
                                                , pDecimalDescuento);
                lcadena = "p-";
                lcadena += a;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // Only the last command's result is returned. When a discount is sent, the line
            // command's own result has already been overwritten.
            return port_status;
        }

        /// <summary>
        /// Both public partial-close methods pass an empty footer, so neither of them prints the
        /// DECRETO3085 lines in CierreFacturaParcialInterno.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, String.Empty);
        }


        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, String.Empty);
        }

        /// <summary>
        /// Applies a net global discount or surcharge, optionally prints two fixed footer lines,
        /// then sends the w command.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            string ft = string.Empty;
            #region Descuento y Recargo
            // Discount and surcharge are netted into one command. With descuento 10 and recargo 4
            // it sends "3" and then p- with 6. With descuento 2 and recargo 5 it sends p+ with 3.
            // Equal non-zero values send p- with 0.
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
                ft = this.DecimalToStringPrint(recargo
                                                , pEnteraDescuento
                                                , pDecimalDescuento);
                lcadena = lcadena + ft;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            #endregion
            
            // Equals is case-sensitive and exact, and a null MensajeFooter throws
            // NullReferenceException here.
            if (MensajeFooter.Equals("DECRETO3085"))
            {
                #region 3085
                lcadena = "i00SE APLICARA REBAJA DEL I.V.A."; //Si no hay nada tiene que mandar Vacio
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239"; //Si no hay nada tiene que mandar Vacio
                port_status = Mi_Enlace.SendCmd(lcadena);
                #endregion 
            }
                      
            // The result of w is not stored. The return value comes from the last command before
            // it, or from an earlier method if no discount or footer was sent.
            lcadena = "w";
            Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }


        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno
                                                , string num_fac, string caja, string sucursal, string cajero
                                                , string totalItems, string vuelto, decimal totalPag
                                                , Dictionary<string, decimal> formPago)
        {
            

            string ft = string.Empty;

            if (formPago != null)
            {
                // Payments go out in descending order of the base class's payment-type keys. Only
                // keys also present in formPago with an amount above zero are sent. For example,
                // with "01" and "20" both paid, "20" goes first as "220" plus the amount.
                foreach (var item in Impresora.dicformasDePago.OrderByDescending(key => key.Key))
                {
                    if (formPago.ContainsKey(item.Key))
                    {
                        if (formPago[item.Key] > 0)
                        {
                            ft = this.DecimalToStringPrint(formPago[item.Key]
                                            , pEnteraFormPago
                                            , pDecimalFormPago);
                            port_status = Mi_Enlace.SendCmd("2" + item.Key + ft);
                            // Each payment is checked immediately, so a rejected payment stops the
                            // close before the remaining payments and the closing commands are
                            // sent.
                            if (!port_status) throw new Exception(this.ObtenerError());
                        }
                    }
                }
            }

            // Only the final 199 command is checked; the results of 3 and 101 are overwritten
            // before the check.
            port_status = Mi_Enlace.SendCmd("3");
            port_status = Mi_Enlace.SendCmd("101");

            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status) throw new Exception(this.ObtenerError());

            // Whenever no exception is thrown, the return value is 1.
            int orden = 1;

            return orden;
        }

        /// <summary>
        /// Close variant for payments subject to IGTF. It sends 3 first and reconciles the sum of
        /// payment types 20 to 24 with pBaseIGTF. It then sends the payments, plus any difference
        /// as a separate payment. Printer flag 50 decides whether the comment block goes before or
        /// after the payments.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno
                                                , string num_fac, string caja, string sucursal, string cajero
                                                , string totalItems, string vuelto, decimal totalPag
                                                , Dictionary<string, decimal> formPago, decimal pBaseIGTF)
        {
            
            string ft = string.Empty;
            bool manejaPagosEnOtraMoneda = false;
            decimal BaseManejaPagosEnOtraMoneda = 0;
            decimal ajuste = 0;

            port_status = Mi_Enlace.SendCmd("3");

            if (formPago != null)
            {
                //obtengo la base bi_manejaPagosEnOtraMoneda
                foreach (var item in formPago.Where(key => key.Key.Contains("20") || key.Key.Contains("21")
                                                        || key.Key.Contains("22") || key.Key.Contains("23")
                                                        || key.Key.Contains("24")))
                {
                    if (item.Value > 0)
                    {
                        BaseManejaPagosEnOtraMoneda += item.Value;
                        // IndexOf tests whether the key appears inside "22_23_24". So "22", "23"
                        // and "24" set the flag, while "20" and "21" clear it.
                        if ("22_23_24".IndexOf(item.Key) >= 0) manejaPagosEnOtraMoneda = true;
                        else manejaPagosEnOtraMoneda = false;
                    }
                }

                // Worked example: payments 20 = 100 and 21 = 50 with pBaseIGTF 120 give a base of
                // 150 and an ajuste of 30. formPago["20"] drops to 70, and 30 is sent later as its
                // own 220 payment, so the total paid stays 150.
                ajuste = BaseManejaPagosEnOtraMoneda - pBaseIGTF;
                if (ajuste > 0)
                {
                    // The caller's dictionary is changed in place. The chosen key (22 or 20) must
                    // exist in it, or the indexer throws KeyNotFoundException. If the reduction
                    // leaves that entry at zero or below, the payment loop skips it.
                    if (manejaPagosEnOtraMoneda) formPago["22"] = formPago["22"] - ajuste;
                    else formPago["20"] = formPago["20"] - ajuste;
                }

                // Flag 50 of this fresh S3 snapshot decides when imprimeComentarioParametros runs.
                // With 0 it prints the comment lines here, before any payment. With 1 it prints
                // them after the payments, just before 199.
                EstatusS3 = Mi_Enlace.GetS3PrinterData();
                if (EstatusS3.AllSystemFlags[50].Equals(0)) imprimeComentarioParametros(vendedor, caja, turno, sucursal, cajero, totalItems);
                

                foreach (var item in Impresora.dicformasDePago.OrderByDescending(key => key.Key))
                {
                    if (formPago.ContainsKey(item.Key))
                    {
                        if (formPago[item.Key] > 0)
                        {
                            ft = this.DecimalToStringPrint(formPago[item.Key]
                                            , pEnteraFormPago
                                            , pDecimalFormPago);
                            port_status = Mi_Enlace.SendCmd("2" + item.Key + ft);
                            if (!port_status) throw new Exception(this.ObtenerError());
                        }
                    }
                }                                
                
                // The amount taken off above is sent on its own, as 222 for payment type 22 or 220
                // for type 20, using the payment digit counts.
                if (ajuste > 0)
                {
                    ft = this.DecimalToStringPrint(ajuste
                                                    , pEnteraFormPago
                                                    , pDecimalFormPago);

                    if (manejaPagosEnOtraMoneda)
                        port_status = Mi_Enlace.SendCmd("222" + ft);
                    else
                        port_status = Mi_Enlace.SendCmd("220" + ft);
                    if (!port_status) throw new Exception(this.ObtenerError());
                    
                }
            }

            // 101 is sent only while a fresh S2 snapshot reports an amount still payable.
            EstatusS2 = Mi_Enlace.GetS2PrinterData();
            if (EstatusS2.AmountPayable > 0) port_status = Mi_Enlace.SendCmd("101");
            // When formPago is null, EstatusS3 was not refreshed in this call, so the flag comes
            // from an earlier snapshot.
            if (EstatusS3.AllSystemFlags[50].Equals(1)) imprimeComentarioParametros(vendedor, caja, turno, sucursal, cajero, totalItems);

            
            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status) throw new Exception(this.ObtenerError());

            int orden = 1;

            return orden;
        }

        /// <summary>
        /// Closes a return with 3, 101 and 199 and returns true. Only 199 is checked, and a failure
        /// there throws with the printer status text.
        /// </summary>
        public override bool CierreDevolucion(int tipo
                                                , string telef
                                                , string direc
                                                , string vendedor
                                                , string turno
                                                , string num_fac
                                                , string caja
                                                , string sucursal
                                                , string cajero
                                                , string totalItems
                                                , string vuelto)
        {

            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);            
            lcadena = "101";
            port_status = Mi_Enlace.SendCmd(lcadena);


            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status) throw new Exception(this.ObtenerError());
                        
            return true;
        }

        /// <summary>
        /// Return close with IGTF. It follows the IGTF overload of CierreFacturaFinal, but it does
        /// not refresh EstatusS3, and a positive biIGTF is sent as a single 220 payment.
        /// </summary>
        public override bool CierreDevolucion(int tipo
                                                , string telef
                                                , string direc
                                                , string vendedor
                                                , string turno
                                                , string num_fac
                                                , string caja
                                                , string sucursal
                                                , string cajero
                                                , string totalItems
                                                , string vuelto, decimal biIGTF)
        {
            

            port_status = Mi_Enlace.SendCmd("3");

            // EstatusS3 here is the snapshot from the most recent GetS3PrinterData call made
            // elsewhere, for example by validarTasas, cargarConfiguracionImpresora or a sale
            // close.
            if (EstatusS3.AllSystemFlags[50].Equals(0)) imprimeComentarioParametros(vendedor, caja, turno, sucursal, cajero, totalItems);

            if (biIGTF > 0)
            {
                string ft = this.DecimalToStringPrint(biIGTF, pEnteraFormPago, pDecimalFormPago);
                port_status = Mi_Enlace.SendCmd("220" + ft);
                if (!port_status) throw new Exception(this.ObtenerError());
            }

            EstatusS2 = Mi_Enlace.GetS2PrinterData();
            // As in the sale close, 101 goes out only when the printer still reports an amount
            // payable.
            if (EstatusS2.AmountPayable > 0) port_status = Mi_Enlace.SendCmd("101");
            if (EstatusS3.AllSystemFlags[50].Equals(1)) imprimeComentarioParametros(vendedor, caja, turno, sucursal, cajero, totalItems);


            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status) throw new Exception(this.ObtenerError());

            return true;
        }

        public string quita(string cadena)
        {
            string s = "";
            return s;

        }

        /// <summary>
        /// Sends a fixed command and returns its result as the text "True" or "False", not a model
        /// name.
        /// </summary>
        public override string Modelo2()
        {
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status.ToString();
        }

        /// <summary>
        /// Return header: standard fields plus the returned invoice's serial, number and date, or
        /// free lines from the &lt;custom&gt; XML. Unlike EncabezadoFactura it has no try/catch and
        /// does not throw on a false result. It simply returns the last command's result.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            Mi_Enlace.CloseFpCtrl(); //cierra puerto de comunicacion
            Mi_Enlace.OpenFpCtrl(PuertoImpresora);

            if (!direccion.ToLower().Contains("<custom>"))
            {
                #region Impresion Standard

                string Cliente1 = String.Empty;
                string Cliente21 = String.Empty;
                cliente = cliente.Trim();

                // Uses the same split as the invoice header: up to 40 characters on iS*, with
                // longer names continuing after 39 on i01. Here the address uses i02 and i03.
                if (cliente.Length <= 40) { Cliente1 = cliente.Trim().Substring(0, cliente.Length); }
                else
                {
                    Cliente1 = cliente.Trim().Substring(0, 39);
                    Cliente21 = cliente.Trim().Substring(39, cliente.Length - Cliente1.Length).Trim();
                }

                lcadena = "iS*" + Cliente1;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i01" + Cliente21; //Si no hay nada tiene que mandar Vacio
                port_status = Mi_Enlace.SendCmd(lcadena);


                string Direccion3 = String.Empty;
                string Direccion4 = String.Empty;
                direccion = direccion.Trim();

                if (direccion.Length <= 40)
                {
                    Direccion3 = direccion.Trim().Substring(0, direccion.Length);
                }
                else
                {
                    Direccion3 = direccion.Trim().Substring(0, 39);
                    Direccion4 = direccion.Trim().Substring(39, direccion.Length - Direccion3.Length).Trim();
                }

                lcadena = "i02" + Direccion3;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i03" + Direccion4;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i04Tlf: " + telefono; //Si no hay nada tiene que mandar Vacio
                port_status = Mi_Enlace.SendCmd(lcadena);

                // Ndevol, serial and Nfact_profit are trimmed, so a null value for any of them
                // throws NullReferenceException.
                lcadena = "i05Dev: " + Ndevol.Trim(); //Si no hay nada tiene que mandar Vacio
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iR*" + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iI*" + serial.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iF*" + Nfact_profit.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                // The date is cut to its first 10 characters, so a shorter fechafact throws
                // ArgumentOutOfRangeException.
                lcadena = "iD*" + fechafact.Substring(0, 10);
                port_status = Mi_Enlace.SendCmd(lcadena);
                #endregion
            }
            else
            {
                #region Impresión Custom
                XDocument xmldata = XDocument.Parse(direccion);

                int icount = 1;
                int icount2 = 1;
                var query = from c in xmldata.Element("custom").Descendants("I100").Descendants("linea")
                            select c;

                //NO TIENE LIMITE DE LINEAS, EL ULTIMO RENGLON ES DE LOS PAGOS

                if (query.Count() == 0)
                    query = from c in xmldata.Element("custom").Descendants("I101").Descendants("linea")
                            select c;

                // In the custom path the 1st linea becomes the iS* line and the 3rd becomes the
                // iR* line. The rest are numbered from i01 by a second counter. Five lines give
                // iS*, i01, iR*, i02, i03.
                foreach (XElement itm in query)
                {
                    if (icount == 1)
                        lcadena = "iS*" + itm.Value;
                    else if (icount == 3)
                        lcadena = "iR*" + itm.Value;
                    else
                    {
                        lcadena = "i" + icount2.ToString("0#") + itm.Value;
                        icount2 += 1;
                    }

                    port_status = Mi_Enlace.SendCmd(lcadena);
                    icount += 1;
                }
                #endregion
            }

            return port_status;
        }

        /// <summary>
        /// Same as the overload above without the Ndevol line, so the telephone stays on i04 and no
        /// i05 line is sent.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit
                                                    , string fechafact, string serial)
        {
            Mi_Enlace.CloseFpCtrl(); //cierra puerto de comunicacion
            Mi_Enlace.OpenFpCtrl(PuertoImpresora);

            if (!direccion.ToLower().Contains("<custom>"))
            {
                #region Impresion Standard

                string Cliente1 = String.Empty;
                string Cliente21 = String.Empty;
                cliente = cliente.Trim();

                if (cliente.Length <= 40) { Cliente1 = cliente.Trim().Substring(0, cliente.Length); }
                else
                {
                    Cliente1 = cliente.Trim().Substring(0, 39);
                    Cliente21 = cliente.Trim().Substring(39, cliente.Length - Cliente1.Length).Trim();
                }

                lcadena = "iS*" + Cliente1;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i01" + Cliente21; //Si no hay nada tiene que mandar Vacio
                port_status = Mi_Enlace.SendCmd(lcadena);


                string Direccion3 = String.Empty;
                string Direccion4 = String.Empty;
                direccion = direccion.Trim();

                if (direccion.Length <= 40)
                {
                    Direccion3 = direccion.Trim().Substring(0, direccion.Length);
                }
                else
                {
                    Direccion3 = direccion.Trim().Substring(0, 39);
                    Direccion4 = direccion.Trim().Substring(39, direccion.Length - Direccion3.Length).Trim();
                }

                lcadena = "i02" + Direccion3;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i03" + Direccion4;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i04Tlf: " + telefono; //Si no hay nada tiene que mandar Vacio
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iR*" + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iI*" + serial.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iF*" + Nfact_profit.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iD*" + fechafact.Substring(0, 10);
                port_status = Mi_Enlace.SendCmd(lcadena);
                #endregion
            }
            else
            {
                #region Impresión Custom
                XDocument xmldata = XDocument.Parse(direccion);

                int icount = 1;
                int icount2 = 1;
                var query = from c in xmldata.Element("custom").Descendants("I100").Descendants("linea")
                            select c;

                //NO TIENE LIMITE DE LINEAS, EL ULTIMO RENGLON ES DE LOS PAGOS

                if (query.Count() == 0)
                    query = from c in xmldata.Element("custom").Descendants("I101").Descendants("linea")
                            select c;

                foreach (XElement itm in query)
                {
                    if (icount == 1)
                        lcadena = "iS*" + itm.Value;
                    else if (icount == 3)
                        lcadena = "iR*" + itm.Value;
                    else
                    {
                        lcadena = "i" + icount2.ToString("0#") + itm.Value;
                        icount2 += 1;
                    }

                    port_status = Mi_Enlace.SendCmd(lcadena);
                    icount += 1;
                }
                #endregion
            }

            return port_status;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol,
                                                    string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            //se dejó en la interface un método encabezado sobrecargado para compatibilidad con versiones
            //anteriores del profit instalado en el equipo, por el momento no se usa.
            return true;
        }

        /// <summary>
        /// Return line: picks a d prefix from ComandoAux, from a numeric tasa or from a literal d1
        /// to d3. It then builds price, quantity, code and description exactly as RenglonesFactura
        /// does.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo
                                                    , decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string a = string.Empty;
            string g = string.Empty;
            decimal tasaValor;
            int flag = 2;

            if (ComandoAux.Count > 0)
            {
                // With ComandoAux entries, TASA is used as given, and a missing TASA falls back to
                // d0.
                if (ComandoAux.ContainsKey("TASA")) lcadena = ComandoAux["TASA"].ToString();
                else lcadena = "d0";
                if (ComandoAux.ContainsKey("FLAG1")) flag = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else if (decimal.TryParse(tasa, out tasaValor))
            {
                // A numeric tasa maps by value: 12 or 16 give d1, 8 gives d2, 22 gives d3, and any
                // other number, such as 0, gives d0. decimal.TryParse uses the current culture.
                if (tasaValor == 12 || tasaValor == 16)
                    lcadena = "d1";
                else if (tasaValor == 8)
                    lcadena = "d2";
                else if (tasaValor == 22)
                    lcadena = "d3";
                else
                    lcadena = "d0"; //impuesto excento
            }
            else if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
            {
                // A non-numeric tasa is accepted only as d1, d2 or d3 after trimming; anything
                // else goes out as d0.
                lcadena = tasa.Trim();
            }
            else
            {
                lcadena = "d0";
            }

            g = this.DecimalToStringPrint(precio
                                            , pEnteraMonto
                                            , pDecimalMonto);
            a = this.DecimalToStringPrint(cantidad
                                        , pEnteraCantidad
                                        , pDecimalCantidad);

            // Same layout as RenglonesFactura: a 44-column code when present, and a description of
            // exactly 36 characters.
            string codigoProducto = (!String.IsNullOrEmpty(codigo)) ? codigo.Trim().PadRight(44, ' ') : String.Empty;
            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + g + a + codigoProducto + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            if (descuento > 0)
            {
                lcadena = "p-";
                a = this.DecimalToStringPrint(descuento
                                                , pEnteraDescuento
                                                , pDecimalDescuento);
                lcadena = lcadena + a;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Sends one return line without a product code. The single-character prefix is chosen from
        /// the numeric rate, and no discount command is sent.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string a = string.Empty;
            string g = string.Empty;
            lcadena = string.Empty;

            // Convert.ToDecimal throws FormatException for a non-numeric tasa. For null it returns
            // 0, which selects the default prefix.
            decimal tasaValor = Convert.ToDecimal(tasa);

            // 12 or 16 select ¡, 8 selects ¢, 22 selects £, and any other value selects the
            // character with code A0 hex. For example, "16" gives ¡ followed by the price.
            if (tasaValor == 12 || tasaValor == 16)
                lcadena = "¡";
            else if (tasaValor == 8)
                lcadena = "¢";
            else if (tasaValor == 22)
                lcadena = "£";
            else
                lcadena += (char)Convert.ToInt32("A0", 16);

            g = this.DecimalToStringPrint(precio
                                            , pEnteraMonto
                                            , pDecimalMonto);
                       
            a = this.DecimalToStringPrint(cantidad
                                            , pEnteraCantidad
                                            , pDecimalCantidad);

            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + g + a + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override bool LimpiaBuffer()
        {
            /*
            LIMPIA EL BUFFER
            */
            lcadena = "e";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool AnularFactura()
        {
            /*
            CANCELA LA FACTURA (CONOCIDO COMO COMANDO CANCELA)
            (Repite la operación anterior, pero como el documento no se pudo cerrar, anula al final del documento, 
            los movimientos realizados en la calculadora fiscal. No se prevé que vaya a utilizarse esta función.)
            */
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
        /// Opens a non-fiscal document by sending its first line with a fixed title.
        /// RenglonDocumentoNOFiscal uses the same 800 prefix for each further line, and
        /// CierreDocumentoNOFiscal sends the last line with 810.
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
            lcadena = "810" + linea;//Fin Doc No Fiscal
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Writes the S1 status into nombre.txt in the working directory and returns its 12th line
        /// (zero-based index 11). If the file has 11 lines or fewer, the loop ends with line null
        /// and null is returned.
        /// </summary>
        public override string UltimoZ()
        {
            /*
            RETORNA EL ULTIMO Z IMPRESO
            */
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            if (!port_status) throw new Exception(this.ObtenerError());
            StreamReader sr = new StreamReader("nombre.txt");
            string line;
            int counter = 0;
            while ((line = sr.ReadLine()) != null)
            {
                if (counter == 11)
                {
                    break; //salido del ciclo
                }
                counter++;
            }
            sr.Close();
            return line;
        }

        /// <summary>
        /// Reads the same file as UltimoZ and returns the 3rd line (index 2), or null for a shorter
        /// file. It also refreshes the shared EstatusS1 snapshot before the file is written.
        /// </summary>
        public override string UltimaFactura()
        {
            /*
            RETORNA EL ULTIMO FACTURA IMPRESA
            */
            EstatusS1 = Mi_Enlace.GetS1PrinterData();
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            if (!port_status) throw new Exception(this.ObtenerError());

            StreamReader sr = new StreamReader("nombre.txt");
            string line;
            int counter = 0;
            while ((line = sr.ReadLine()) != null)
            {
                if (counter == 2)
                {
                    break; //salido del ciclo
                }
                counter++;
            }
            sr.Close();
            return line;
        }

        /// <summary>
        /// Same file read, returning the 7th line (index 6), or null if the file is shorter.
        /// </summary>
        public override string UltimaNC()
        {
            /*
            RETORNA LA ULTIMA NOTA DE CREDITO IMPRESA
            */
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            if (!port_status) throw new Exception(this.ObtenerError());

            StreamReader sr = new StreamReader("nombre.txt");
            string line;
            int counter = 0;
            while ((line = sr.ReadLine()) != null)
            {
                if (counter == 6)
                {
                    break; //salido del ciclo
                }
                counter++;
            }
            sr.Close();
            return line;
        }

        /// <summary>
        /// Same file read, returning the 5th line (index 4), or null if the file is shorter.
        /// </summary>
        public override string UltimaNDB()
        {
            /*
            RETORNA LA ULTIMA NOTA DE DEBITO IMPRESA
            */
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            if (!port_status) throw new Exception(this.ObtenerError());

            StreamReader sr = new StreamReader("nombre.txt");
            string line;
            int counter = 0;
            while ((line = sr.ReadLine()) != null)
            {
                if (counter == 4)
                {
                    break; //salido del ciclo
                }
                counter++;
            }
            sr.Close();
            return line;
        }
                                
        /// <summary>
        /// Same file read, returning the 14th line (index 13), or null if the file is shorter.
        /// </summary>
        public override string SerialImpre()
        {
            
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            if (!port_status) throw new Exception(this.ObtenerError());

            StreamReader sr = new StreamReader("nombre.txt");
            string line;
            int counter = 0;
            while ((line = sr.ReadLine()) != null)
            {
                if (counter == 13) // Impresora Modelo: TFHKVENSRP280-SRP812-HKA80
                {
                    break; //salido del ciclo
                }
                counter++;
            }
            sr.Close();
            return line;
        }

        /// <summary>
        /// Reopens the link on the current port and returns CheckFPrinter's answer. Only
        /// ArgumentNullException and ObjectDisposedException become false; any other exception
        /// reaches the caller.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {                
                Mi_Enlace.CloseFpCtrl();
                Mi_Enlace.OpenFpCtrl(PuertoImpresora);
                return Mi_Enlace.CheckFPrinter();
            }
            catch (ArgumentNullException)
            {
                return false;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, or an empty string when iLongitud exceeds the
        /// length. ("ABCDE", 3) gives "ABC", and ("AB", 3) gives "". A length of zero or below also
        /// gives "".
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string sNuevaCadena = string.Empty;
            if (iLongitud > sCadena.Length)
                return string.Empty;
            else
            {
                for (int i = 0; i < iLongitud; i++)
                    sNuevaCadena += sCadena[i].ToString();
                return sNuevaCadena;
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// Reports success without sending any command. EncabezadoFactura calls it before every
        /// invoice header.
        /// </summary>
        public override bool AbrirGaveta()
        {
            return true;
        }

        /// <summary>
        /// Sends the line with an @ prefix. The return is always true, and the command's own result
        /// is kept only in port_status.
        /// </summary>
        public override bool RenglonesComentario(string linea)
        {
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        public override bool ManejaComentario()
        {
            return true;
        }

        /// <summary>
        /// Only comentario is printed, cut to 40 characters and sent on i01. A null comentario
        /// passes the empty check and then throws on Length.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            if (comentario != string.Empty) if (comentario.Length > 40) comentario = comentario.Substring(0, 40);

            Respuesta = Mi_Enlace.SendCmd("i01" + comentario.ToString());
        }

        public override bool ManejaComentarioFinal()
        {
            return true;
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException("MensajeError");
        }

        /// <summary>
        /// Nets discount and surcharge the same way as CierreFacturaParcialInterno, but without
        /// footer lines or the w command. If both are zero nothing is sent, and the previous
        /// port_status is returned.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            string ft = string.Empty;

            #region Descuento y Recargo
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
                ft = this.DecimalToStringPrint(recargo
                                                , pEnteraDescuento
                                                , pDecimalDescuento);
                lcadena = lcadena + ft;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            #endregion
            return port_status;
        }

        /// <summary>
        /// Builds a readable message from the printer's status string. The first two characters are
        /// looked up as the state, and the next five, trimmed, as the error code.
        /// </summary>
        private string ObtenerError()
        {
            // Both tables are rebuilt on every call.
            Dictionary<string , string> dicEstatus = new Dictionary<string,string>()
            {
                {"00","Status Desconocido"},
                {"01","En Modo Prueba y en Espera"},
                {"02","En Modo Prueba y Emisión de Documentos Fiscales"},
                {"03","En Modo Prueba y Emisión de Documentos No Fiscales"},
                {"04","En Modo Fiscal y en Espera"},
                {"05","En Modo Fiscal y Emisión de Documentos Fiscales"},
                {"06","En Modo Fiscal y Emisión de Documentos No Fiscales"},
                {"07","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Espera"},
                {"08","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                {"09","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"},
                {"10","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Espera"},
                {"11","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                {"12","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"}
            };

            Dictionary<string, string> dicError = new Dictionary<string, string>()
            {
                {"00","No hay Error"},
                {"01","Fin en la Entrega de papel"},
                {"02","Error de índole Mecánico en la entrega de Papel"},
                {"03","Fin en la Entrega de papel y Error Mecánico"},
                {"80","Comando Invalido / Valor Invalido"},
                {"84","Tasa Invalida"},
                {"88","No hay Asignadas Directivas"},
                {"92","Comando Invalido"},
                {"96","Error Fiscal"},
                {"100","Error de la Memoria Fiscal"},
                {"108","Memoria Fiscal llena"},
                {"112","Buffer Completo (Debe enviar el Comando de Reinicio)"},
                {"128","Error en la Comunicación"},
                {"137","No Hay Respuesta"},
                {"144","Error LRC"},
                {"145","Error Interno API"},
                {"153","Error en la Apertura del Archivo"}
            };

            #region Sencilla
                        
            Mi_Enlace.ReadFpStatus();
            // After trimming, Status_Error must have at least 7 characters, or Substring throws
            // ArgumentOutOfRangeException.
            string ErrorDescript = Mi_Enlace.Status_Error.Trim();
            string Estatus = ErrorDescript.Substring(0, 2);
            string Error = ErrorDescript.Substring(2, 5).Trim();
            
            string ErrorDescription1 = string.Empty;
            // TryGetValue leaves the description null for an unknown code. Null concatenates as
            // empty, so the message still shows the raw code.
            dicEstatus.TryGetValue(Estatus, out ErrorDescription1);

            string ErrorDescription2 = string.Empty;
            dicError.TryGetValue(Error, out ErrorDescription2);

            return "Estado: " + Estatus + ".  " + ErrorDescription1 + ".  Error: " + Error + ".   " + ErrorDescription2;
                        
            #endregion           
        }

        /// <summary>
        /// Throws ErrorStatusException with the matching text when the third space-separated part
        /// of Status_Error is a listed code; otherwise it returns true. "00" is absent from this
        /// table, so a no-error status passes.
        /// </summary>
        public override bool ErrorEstatus()
        {
            Dictionary<string, string> dicError = new Dictionary<string, string>()
            {
                {"01","Fin en la Entrega de papel"},
                {"02","Error de índole Mecánico en la entrega de Papel"},
                {"03","Fin en la Entrega de papel y Error Mecánico"},
                {"80","Comando Invalido / Valor Invalido"},
                {"84","Tasa Invalida"},
                {"88","No hay Asignadas Directivas"},
                {"92","Comando Invalido"},
                {"96","Error Fiscal"},
                {"100","Error de la Memoria Fiscal"},
                {"108","Memoria Fiscal llena"},
                {"112","Buffer Completo (Debe enviar el Comando de Reinicio)"},
                {"128","Error en la Comunicación"},
                {"137","No Hay Respuesta"},
                {"144","Error LRC"},
                {"145","Error Interno API"},
                {"153","Error en la Apertura del Archivo"}
            };

            Mi_Enlace.ReadFpStatus();
            // Split(' ') splits on every single space, so repeated spaces yield empty parts and
            // shift which part is index 2. Fewer than three parts throw IndexOutOfRangeException.
            if (dicError.Keys.Count(a => a == Mi_Enlace.Status_Error.Split(' ')[2]) > 0)
                 throw new ErrorStatusException(dicError[Mi_Enlace.Status_Error.Split(' ')[2]]);

            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        /// <summary>
        /// Takes the 7 characters after the first one and appends them twice after RF; for example,
        /// "A0001234" gives "0001234". sNumeroFiscal needs at least 8 characters.
        /// </summary>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same extraction as ReimprimirFactura, sent with RC.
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

        /// <summary>
        /// Matches the default decimal count for quantities set in cargarConfiguracionImpresora.
        /// </summary>
        public override int DecimalesCantidad()
        {
            return 3;
        }

        public override string TotalFactEnCurso()
        {
            return "";
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Compares the system's tax rates with those stored in the printer and rebuilds
        /// TasasImpuestosVenta. Returns an empty string when everything matches, or the message for
        /// the first mismatch found.
        /// </summary>
        public override string validarTasas(Dictionary<string, decimal> pTasasImpuestos)
        {
            EstatusS3 = Mi_Enlace.GetS3PrinterData();
            string G, R, A;
            // Every rate is formatted with 2 integer and 2 decimal digits on both sides, so the
            // comparison is of formatted text, not of decimal values.
            string II = DecimalToStringPrint(0.01m, 2, 2);

            // Tax1, Tax2 and Tax3 are compared with the G, R and A entries below, in that order.
            G = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax1), 2, 2);
            R = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax2), 2, 2);
            A = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax3), 2, 2);
            // With flag 50 at 0 the expected IGTF value is 0.01, and with 1 it is the printer's
            // own TaxIGTF. For any other flag value the initial 0.01 stays.
            if (EstatusS3.AllSystemFlags[50].Equals(0)) II = DecimalToStringPrint(0.01m, 2, 2);
            else if (EstatusS3.AllSystemFlags[50].Equals(1)) II = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.TaxIGTF), 2, 2);

            string str = string.Empty;

            TasasImpuestosVenta = new Dictionary<decimal,string>();
            
            string themoney;

            // Keys are matched case-sensitively. G, R and A are compared and mapped to !, " and #;
            // II is only compared; other keys are ignored. A repeated rate keeps the first prefix
            // added, so if G and R are both 16, 16 maps to whichever entry is enumerated first.
            foreach (var item in pTasasImpuestos)
            {
                themoney = this.DecimalToStringPrint(item.Value, 2, 2);

                if (item.Key.Equals("G"))
                {
                    // Returning on the first mismatch leaves TasasImpuestosVenta holding only the
                    // entries processed before it.
                    if (!themoney.Equals(G)) return str = "La tasa General de la impresora no coincide con el valor configurado en el sistema.";
                    if (!TasasImpuestosVenta.ContainsKey(item.Value)) TasasImpuestosVenta.Add(item.Value, "!");
                }
                if (item.Key.Equals("R"))
                {
                    if (!themoney.Equals(R)) return str = "La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.";
                    if (!TasasImpuestosVenta.ContainsKey(item.Value)) TasasImpuestosVenta.Add(item.Value, "\"");
                }
                if (item.Key.Equals("A"))
                {
                    if (!themoney.Equals(A)) return str = "La tasa Adicional para bienes de consumo de la impresora no coincide con el valor configurado en el sistema.";
                    if (!TasasImpuestosVenta.ContainsKey(item.Value)) TasasImpuestosVenta.Add(item.Value, "#");
                }
                if (item.Key.Equals("II"))
                {
                    if (!themoney.Equals(II)) return str = "IGTF para pago en moneda internacional de la impresora no coincide con el valor configurado en el sistema.";
                }
            }
            
            // 0.00 is mapped to a blank prefix unless a configured rate of 0.00 already claimed
            // it.
            if (!TasasImpuestosVenta.ContainsKey(0.00m)) TasasImpuestosVenta.Add(0.00m, " ");

            // After the rates, each tax type on the printer, including IGTF, must read 2; the
            // first one that does not returns its message. These checks run only if every rate
            // comparison passed.
            if (!EstatusS3.TypeTax1.ToString().Equals("2"))
                return str = "La impresora tiene configurado en el impuesto 1 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            else if (!EstatusS3.TypeTax2.ToString().Equals("2"))
                return str = "La impresora tiene configurado en el impuesto 2 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            else if (!EstatusS3.TypeTax3.ToString().Equals("2"))
                return str = "La impresora tiene configurado en el impuesto 3 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            else if (!EstatusS3.TypeTaxIGTF.ToString().Equals("2"))
                return str = "La impresora tiene configurado en el impuesto 4 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            else
                return str;
        }

        /// <summary>
        /// Sets the digit counts used for every amount sent to the printer. Defaults are set first,
        /// then overridden according to system flag 21 read from the printer.
        /// </summary>
        public override void cargarConfiguracionImpresora()
        {           
            pEnteraMonto = 8;
            pDecimalMonto = 2;
            pEnteraCantidad = 5;
            pDecimalCantidad = 3;
            pEnteraDescuento = 2;
            pDecimalDescuento = 2;
            pEnteraFormPago = 10;
            pDecimalFormPago = 2;

            // This read also refreshes the shared EstatusS3 that the close methods later test for
            // flag 50.
            EstatusS3 = Mi_Enlace.GetS3PrinterData();
            long decimales_montopago = EstatusS3.AllSystemFlags[21];

            // Flag 1 gives 7 integer and 3 decimal digits for amounts; 2 gives 6 and 4; 11 gives
            // 11 and 1; 12 gives 12 and 0. Flag 30 gives 14 and 2 for amounts, 14 and 3 for
            // quantities, and 15 and 2 for payments. Any other value keeps the defaults, and
            // discounts stay at 2 and 2 in every case.
            switch (decimales_montopago)
            {
                case 1: pEnteraMonto = 7; pDecimalMonto = 3; break;
                case 2: pEnteraMonto = 6; pDecimalMonto = 4; break;
                case 11: pEnteraMonto = 11; pDecimalMonto = 1; break;
                case 12: pEnteraMonto = 12; pDecimalMonto = 0; break;
                case 30: pEnteraMonto = 14; pDecimalMonto = 2; pEnteraCantidad = 14; pDecimalCantidad = 3;
                    pEnteraFormPago = 15; pDecimalFormPago = 2; break;
            }
        }

        public override bool manejaIGTF()
        {
            return true;
        }

        public override bool manejaNDB()
        {
            return true;
        }

        public override bool manejaComentarioGlobal()
        {
            return true;
        }        

        /// <summary>
        /// Prints a comment on lines i08 and i09 with the same 40/39 split as the headers. An empty
        /// comment sends nothing, and whenever i08 is sent, i09 is sent too, possibly empty.
        /// </summary>
        public override void imprimeComentarioGlobal(string comentario)
        {
            string Comentario1 = String.Empty;
            string Comentario2 = String.Empty;
            if (comentario != string.Empty)
            {
                comentario = comentario.Trim();
                if (comentario.Length <= 40) { Comentario1 = comentario.Trim().Substring(0, comentario.Length); }
                else
                {
                    Comentario1 = comentario.Trim().Substring(0, 39);
                    Comentario2 = comentario.Trim().Substring(39, comentario.Length - Comentario1.Length).Trim();
                }
                
                Respuesta = Mi_Enlace.SendCmd("i08" + Comentario1.ToString());
                Respuesta = Mi_Enlace.SendCmd("i09" + Comentario2.ToString());
            }
        }

        /// <summary>
        /// Each value is cut to 40 characters and sent on its own line, i02 to i07, in the order
        /// vendedor, turno, caja, sucursal, cajero, totalItems, which differs from the parameter
        /// order. Results go to Respuesta and are not checked, so a failed line does not stop the
        /// close.
        /// </summary>
        public void imprimeComentarioParametros(string vendedor, string caja, string turno, string sucursal, string cajero, string totalItems)
        {
            // A null argument passes the empty check and then throws NullReferenceException on
            // Length.
            if (vendedor != string.Empty) if (vendedor.Length > 40) vendedor = vendedor.Substring(0, 40);
            if (caja != string.Empty) if (caja.Length > 40) caja = caja.Substring(0, 40);
            if (turno != string.Empty) if (turno.Length > 40) turno = turno.Substring(0, 40);
            if (sucursal != string.Empty) if (sucursal.Length > 40) sucursal = sucursal.Substring(0, 40);
            if (cajero != string.Empty) if (cajero.Length > 40) cajero = cajero.Substring(0, 40);
            if (totalItems != string.Empty) if (totalItems.Length > 40) totalItems = totalItems.Substring(0, 40);

            Respuesta = Mi_Enlace.SendCmd("i02" + vendedor.ToString());
            Respuesta = Mi_Enlace.SendCmd("i03" + turno.ToString());
            Respuesta = Mi_Enlace.SendCmd("i04" + caja.ToString());
            Respuesta = Mi_Enlace.SendCmd("i05" + sucursal.ToString());
            Respuesta = Mi_Enlace.SendCmd("i06" + cajero.ToString());
            Respuesta = Mi_Enlace.SendCmd("i07" + totalItems.ToString());
        }
    }
}
