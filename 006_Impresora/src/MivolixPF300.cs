/*
 * Drives a PF300 fiscal printer through the native pnpdll.dll exports, turning invoice, return,
 * report and non-fiscal-document calls from the Impresora base into those exports. The constructor
 * sets the model and opens the serial port, after which a sale runs header, lines, partial close
 * with optional global discount, and final close with footer lines and total. Amounts, quantities,
 * tax rates and discount percentages are first formatted into the fixed string layouts the exports
 * take, and every export answers with a string that counts as success when it is "OK". Most raw
 * replies land in the shared field lcadena, and the counter queries poll the device status and
 * then cut fixed-position fields out of the last reply.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ImpresoraFiscalSS;
using System.Xml.Linq;
using System.IO.Ports;
using System.Data.SQLite;
using System.Threading;
namespace Impresora
{
    /// <summary>
    /// Each instance opens the port in its constructor, while the library object Mi_enlace is
    /// static and shared by all instances.
    /// </summary>
    public class MivolixPF300 : Impresora
    {
        #region attributes
        /// <summary>
        /// Static, so every instance and every call to DevuelveRenglon share one object.
        /// </summary>
        public static ImpresoraFiscalSS.Class1 Mi_enlace = new ImpresoraFiscalSS.Class1();
        /// <summary>
        /// Holds the most recent raw reply from a printer call; devolverTasa also writes its result
        /// here.
        /// </summary>
        public string lcadena;
        /// <summary>
        /// Ends up holding only the result of opening the port, since each constructor step
        /// overwrites it.
        /// </summary>
        public bool port_status=false;
        #endregion

        #region Funciones para Interaccion con dll
        /// <summary>
        /// All imports below point to pnpdll.dll, marshal strings as ANSI and return the printer
        /// reply as a string, which the methods compare with "OK".
        /// </summary>
        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFAbreNF", CharSet = CharSet.Ansi)]
        public static extern string PFAbreNF();

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFabrefiscal", CharSet = CharSet.Ansi)]
        public static extern string PFabrefiscal(string Razon, string RIF);


        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFtotal", CharSet = CharSet.Ansi)]
        public static extern string PFtotal();

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFrepz", CharSet = CharSet.Ansi)]
        public static extern string PFrepz();

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFrepx", CharSet = CharSet.Ansi)]
        public static extern string PFrepx();

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFrenglon", CharSet = CharSet.Ansi)]
        public static extern string PFrenglon(string Descripcion, string cantidad, string monto, string iva);


        //PFabrepuerto
        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFabrepuerto", CharSet = CharSet.Ansi)]
        public static extern string PFabrepuerto(string numero);

        //PFcierrapuerto
        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFcierrapuerto", CharSet = CharSet.Ansi)]
        public static extern string PFcierrapuerto();

        //PFDisplay950
        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFDisplay950", CharSet = CharSet.Ansi)]
        public static extern string PFDisplay950(string edlinea);


        //PFLineaNF
        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFLineaNF", CharSet = CharSet.Ansi)]
        public static extern string PFLineaNF(string edlinea);


        //PFcierraNF
        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFCierraNF", CharSet = CharSet.Ansi)]
        public static extern string PFCierraNF();

        //PFDescuento

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFDescuento", CharSet = CharSet.Ansi)]
        public static extern string PFDescuento(string edbarra, string monto);


        //PFCortar

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFCortar", CharSet = CharSet.Ansi)]
        public static extern string PFCortar();

        //PFTfiscal

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFTfiscal", CharSet = CharSet.Ansi)]
        public static extern string PFTfiscal(string edlinea);


        //PFparcial

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFparcial", CharSet = CharSet.Ansi)]
        public static extern string PFparcial();


        //PFSerial

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFSerial", CharSet = CharSet.Ansi)]
        public static extern string PFSerial();

        //PFtoteconomico

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFtoteconomico", CharSet = CharSet.Ansi)]
        public static extern string PFtoteconomico();

        //PFCancelaDoc

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFCancelaDoc", CharSet = CharSet.Ansi)]
        public static extern string PFCancelaDoc(string edlinea, string monto);


        //PFGaveta

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFGaveta", CharSet = CharSet.Ansi)]
        public static extern string PFGaveta();


        //PFDevolucion

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFDevolucion", CharSet = CharSet.Ansi)]
        public static extern string PFDevolucion(string razon, string rif, string comp, string maqui, string fecha, string hora);



        //PFSlipON

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFSlipON", CharSet = CharSet.Ansi)]
        public static extern string PFSlipON();

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFSLIPOFF", CharSet = CharSet.Ansi)]
        public static extern string PFSLIPOFF();



        //PFestatus

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFestatus", CharSet = CharSet.Ansi)]
        public static extern string PFestatus(string edlinea);


        //PFreset

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFreset", CharSet = CharSet.Ansi)]
        public static extern string PFreset();

        //PFendoso

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFendoso", CharSet = CharSet.Ansi)]
        public static extern string PFendoso(string campo1, string campo2, string campo3, string tipoendoso);



        //PFvalida675

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFvalida675", CharSet = CharSet.Ansi)]
        public static extern string PFvalida675(string campo1, string campo2, string campo3, string campo4);


        //PFCheque2

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFCheque2", CharSet = CharSet.Ansi)]
        public static extern string PFCheque2(string mon, string ben, string fec, string c1, string c2, string c3, string c4, string campo1, string campo2);


        //PFcambiofecha

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFcambiofecha", CharSet = CharSet.Ansi)]
        public static extern string PFcambiofecha(string edfecha, string edhora);


        //PFcambiatasa

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFcambiatasa", CharSet = CharSet.Ansi)]
        public static extern string PFcambiatasa(string t1, string t2, string t3);


        //PFBarra

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFBarra", CharSet = CharSet.Ansi)]
        public static extern string PFBarra(string edbarra);


        //PFVoltea

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFVoltea", CharSet = CharSet.Ansi)]
        public static extern string PFVoltea();


        //PFLeereloj

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFLeereloj", CharSet = CharSet.Ansi)]
        public static extern string PFLeereloj();


        //PFrepMemNF

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFrepMemNF", CharSet = CharSet.Ansi)]
        public static extern string PFrepMemNF(string desf, string hasf, string modmem);


        //PFRepMemoriaNumero

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFRepMemoriaNumero", CharSet = CharSet.Ansi)]
        public static extern string PFRepMemoriaNumero(string desn, string hasn, string modmem);


        //PFCambtipoContrib

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFCambtipoContrib", CharSet = CharSet.Ansi)]
        public static extern string PFCambtipoContrib(string tip);

        //PFultimo

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFultimo", CharSet = CharSet.Ansi)]
        public static extern string PFultimo();

        //PFTipoImp

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFTipoImp", CharSet = CharSet.Ansi)]
        public static extern string PFTipoImp(string modelo);


        //PFPago

        [DllImport("pnpdll.dll", ExactSpelling = false, EntryPoint = "PFPago", CharSet = CharSet.Ansi)]
        public static extern string PFPago(string descripcion, string monto);

        #endregion

        #region Methods DLL
        //Constructor 
        public MivolixPF300() {
            // Order matters: close any open port, select model "300", then open port 1; only the
            // last reply decides port_status.
            port_status = false;
            port_status = PFcierrapuerto() == "OK";
            port_status = PFTipoImp("300")=="OK";
            port_status = PFabrepuerto("1") == "OK";
           

        }

        public MivolixPF300(string puerto)
        {
            port_status = false;
            port_status = PFcierrapuerto() == "OK";
            port_status = PFTipoImp("300") == "OK";
            // Takes the fourth character of the port name as the port number, e.g. "COM3" gives
            // "3"; a name shorter than four characters throws.
            port_status = PFabrepuerto(puerto.Substring(3, 1)) == "OK";
          
        }

        /// <summary>
        /// Builds the four-digit rate code: the rate as two integer digits followed by "00", e.g.
        /// "16" gives "1600" and "8" gives "0800". If tasa does not parse, it returns whatever
        /// lcadena already held.
        /// </summary>
        public string devolverTasa(string tasa)
        {
           decimal tas=0;
           if (decimal.TryParse(tasa,out tas))
           {
               lcadena = tas.ToString("00") + replicate("0", 2);
           }
            return lcadena;
        }


        /// <summary>
        /// Doubles the string cantidad - 1 times, so a count of 2 returns two copies and a count of
        /// 3 returns four; 1 or less returns the input unchanged.
        /// </summary>
        private string replicate(string cadena, int cantidad)
        {
            for (int i = 1; i < cantidad; i++)
            {
                cadena = cadena + cadena;
            }
            return cadena;
        }

        //metodo para convertir cantidad a string
        public static string devolverCatidadEnString(decimal valor,int decimales)
        {
            // Copies the current culture and forces "." as decimal separator so the printer always
            // receives a point whatever the regional settings.
            System.Globalization.CultureInfo invarianCulture = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.LCID);
            invarianCulture.NumberFormat.NumberDecimalSeparator = ".";
            // With decimales 3 the pattern is "{0:#.000}"; the value is rounded away from zero
            // first, e.g. 2 gives "2.000" and 1.005 at 2 decimals gives "1.01".
            string formatoTasa = "{0:#." + new String('0', decimales) + "}";
            formatoTasa = String.Format(invarianCulture, formatoTasa, Math.Round(valor, decimales, MidpointRounding.AwayFromZero));
            return formatoTasa;
        }

        //Metodo para manejar los descuentos de la impresora 
        public string devolverDescuentoString(decimal valor)
        {
            int pre_descuento = 0;
            int pos_descuento = 0;
            valor =100- valor;
            valor = Math.Round(valor, 6);
            pre_descuento = (int)(decimal.Truncate(valor));
            pos_descuento = (int)(decimal.Truncate(( valor - (decimal)pre_descuento) * 1000000));
            string retVal=pre_descuento.ToString();
            retVal += string.Format("{0:000000}", pos_descuento); 
            return retVal;
        }
        #endregion

        #region Methods that all the clases must have
        public override string Modelo()
        {
            return "Pnp PF300";
        }


        /// <summary>
        /// Caps the client name at 80 characters and the tax id at 12 before opening the fiscal
        /// invoice.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            if (cliente.Length > 80)
                cliente = cliente.Substring(0, 80);
            if (rif.Length > 12)
                rif = rif.Substring(0, 12);
            //ANADADIO PARA SOPORTAR XML
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xmlDoc = XDocument.Parse(direccion);
                System.Collections.Generic.IEnumerable<XElement> descendants = xmlDoc.Element("custom").Descendants("I501")
                    .Descendants("linea");
                int cont = 1;
                foreach (var item in descendants)
                {
                    if (cont == 1)
                        cliente = item.Value;
                    else if (cont == 2)
                        rif = item.Value;

                    cont++;
                }
            }
            // Success depends only on the open-invoice reply; direccion, telefono and Nfact_profit
            // are not sent.
            return PFabrefiscal(cliente, rif) == "OK";
        }

        /// <summary>
        /// The extended overload opens nothing on the printer and reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            if (cliente.Length > 80)
                cliente = cliente.Substring(0, 80);
            if (rif.Length > 12)
                rif = rif.Substring(0, 12);
            // Rebuilds the date from characters 0-5 and 8-9 of fechafact, so "dd/MM/yyyy" becomes
            // "dd/MM/yy"; input shorter than 10 characters throws.
            string fecha = fechafact.Substring(0, 6) + fechafact.Substring(8, 2);
            string hora = string.Empty;
            // The time starts at index 10: when more than 5 characters follow, the last five of
            // the trimmed text are dropped (21 characters give 6 from index 10); otherwise
            // everything after index 10 is kept.
            int validacion = fechafact.TrimEnd().Length - 10;
            if (validacion > 5)
                hora = fechafact.Substring(10, fechafact.TrimEnd().Length - 15);
            else
                hora = fechafact.Substring(10, fechafact.TrimEnd().Length - 10);
            //ANADADIO PARA SOPORTAR XML
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xmlDoc = XDocument.Parse(direccion);
                System.Collections.Generic.IEnumerable<XElement> descendants = xmlDoc.Element("custom").Descendants("I501")
                    .Descendants("linea");
                int cont = 1;
                foreach (var item in descendants)
                {
                    if (cont == 1)
                        cliente = item.Value;
                    else if (cont == 2)
                        rif = item.Value;

                    cont++;
                }
            }
            // The original document number and printer serial travel as the comp and maqui
            // arguments; every value is trimmed first.
            return PFDevolucion(cliente.Trim(), rif.Trim(), Nfact_profit.Trim(), serial.Trim(), fecha.Trim(), hora.Trim()) == "OK";
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        public override bool ReporteZ()
        {
            return PFrepz() == "OK";

        }

        public override bool ReporteX()
        {
            return PFrepx() == "OK";
        }

        /// <summary>
        /// Returns true whatever the printer answers; the replies only reach lcadena.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            lcadena = string.Empty;
            lcadena = PFrenglon(descripcion, devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio,2),2), devolverTasa(tasa));
            // A discount is printed as a second line named "Descuento" with the quantity negated
            // and montoDescuento as price, at the same tax rate as the item.
            if (descuento != 0)
                lcadena = PFrenglon("Descuento", "-"+devolverCatidadEnString(cantidad,3), devolverCatidadEnString(decimal.Round(montoDescuento,2),2), devolverTasa(tasa));
            return true;
        }

        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            lcadena = string.Empty;
            // Return lines cap the description at 40 characters.
            if (descripcion.Length <= 40)
                lcadena = PFrenglon(descripcion, devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio,2),2), devolverTasa(tasa));
            else
                lcadena = PFrenglon(descripcion.Substring(0, 40), devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio,2),2), devolverTasa(tasa));
            // Here the discount amount is derived from the percentage rather than passed in, e.g.
            // precio 50 and descuento 10 print a 5.00 discount line.
            if (descuento != 0)
                lcadena = PFrenglon("Descuento","-"+ devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(decimal.Round(precio * descuento / 100,2),2), devolverTasa(tasa));
            return true;
        }


        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo,string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo,string.Empty);
        }

        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {

            // A global discount goes through PFDescuento with the complement string, so a 10
            // percent discount is sent as "90000000"; its reply is not checked.
            if (descuento != 0)
            {
                string carga = PFDescuento("Descuento Glob.",devolverDescuentoString(descuento));
            }

            // The partial close succeeds only if the subtotal command answers "OK".
            return PFparcial() == "OK";
        }

        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // Each field becomes empty when null or empty and is cut to 50 characters, labels
            // included, so a long address keeps its "Direccion: " prefix.
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > 50)
                vendedor = vendedor.Substring(0, 50);
            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > 50)
                turno = turno.Substring(0, 50);
            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > 50)
                num_fac = num_fac.Substring(0, 50);
            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > 50)
                caja = caja.Substring(0, 50);
            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > 50)
                sucursal = sucursal.Substring(0, 50);
            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > 50)
                cajero = cajero.Substring(0, 50);

            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;
            if (telef.Length > 50)
                telef = telef.Substring(0, 50);
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion: " + direc;
            if (direc.Length > 50)
                direc = direc.Substring(0, 50);
            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > 50)
                totalItems = totalItems.Substring(0, 50);
            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            if (vuelto.Length > 50)
                vuelto = vuelto.Substring(0, 50);

            // Prints invoice number, address, phone and change as fiscal text lines in that order,
            // then closes with PFtotal; the method returns 1 without checking any reply.
            lcadena = string.Empty;
            lcadena = PFTfiscal(num_fac);
            lcadena = PFTfiscal(direc);
            lcadena = PFTfiscal(telef);
            lcadena = PFTfiscal(vuelto);
            lcadena = PFtotal();
            return 1;
        }

        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > 50)
                vendedor = vendedor.Substring(0, 50);
            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > 50)
                turno = turno.Substring(0, 50);
            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > 50)
                num_fac = num_fac.Substring(0, 50);
            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > 50)
                caja = caja.Substring(0, 50);
            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > 50)
                sucursal = sucursal.Substring(0, 50);
            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > 50)
                cajero = cajero.Substring(0, 50);

            // Return labels carry no separator after "Telefono" and "Direccion", unlike the
            // invoice close.
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono" + telef;
            if (telef.Length > 50)
                telef = telef.Substring(0, 50);
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion" + direc;
            if (direc.Length > 50)
                direc = direc.Substring(0, 50);
            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > 50)
                totalItems = totalItems.Substring(0, 50);
            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            if (vuelto.Length > 50)
                vuelto = vuelto.Substring(0, 50);
            // Prints address, phone and invoice number, then closes; success depends only on the
            // PFtotal reply.
            lcadena = string.Empty;
            lcadena = PFTfiscal(direc);
            lcadena = PFTfiscal(telef);
            lcadena = PFTfiscal(num_fac);
            lcadena = PFtotal();
            return lcadena == "OK";
        }

        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            // Quantities are made positive and descriptions cut to 39 characters before the item
            // is sent.
            if (cantidad < 0)
                cantidad = cantidad * -1;
            if (descripcion.Length > 39)
                descripcion = descripcion.Substring(0, 39);
            lcadena = string.Empty;
            // Net unit price after the percentage discount, e.g. precio 200 and descuento 5 give
            // 190.
            decimal pasoValor = (precio - (precio * descuento / 100));
            // Sent through the shared Mi_enlace object with "m" and double values, instead of a
            // pnpdll export; the method returns true whatever the reply.
            lcadena = Mi_enlace.Item_Fiscal("m", descripcion, devolverTasa(tasa), (double)cantidad, (double)pasoValor);
            return true;
        }

        /// <summary>
        /// An exception from the cancel call is caught and reported as false, as is any reply
        /// other than "OK".
        /// </summary>
        public override bool AnularFactura()
        {
            try
            {
                lcadena = PFCancelaDoc("C", "0");
            }
            catch (Exception)
            {
                return false;
            }
            return lcadena == "OK";
        }

        public void otrometodo()
        {

        }


        #endregion

        #region Propieties
        public override string Modelo2()
        {
            return String.Empty;
        }

        /// <summary>
        /// Line discounts are not offered, although RenglonesFactura can print one; global
        /// discounts and partial returns are offered.
        /// </summary>
        public override bool PermiteDescRenglon()
        {
            return false;
        }


        public override bool PermiteDescGlobal()
        {
            return true;
        }


        public override bool CapacidadDevuelveRparcial()
        {
            return true;
        }
        #endregion


        #region DocumentoNoFiscal
        /// <summary>
        /// The three non-fiscal steps map one to one onto open, line and close exports; the close
        /// ignores its linea argument.
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            return PFAbreNF() == "OK";
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            return (PFLineaNF(linea) == "OK");
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            return PFCierraNF() == "OK";
        }
        #endregion

        #region Propiedades dinamicas
        public override string UltimoZ()
        {
            // Waits while the status query answers "TO", sleeping 20 ms per try and adding 20 to
            // i, so at most 501 retries or about ten seconds.
            string cadena = PFestatus("N"); 
                //se agregó para mayor seguridad y evitar que retorne la cadena vacia
            for (int i = 0; cadena == "TO" && i <= 10000; cadena = PFestatus("N"))
            {
                Thread.Sleep(20);
                i = i + 20;
            }
            // After the wait it reads the last printer reply and keeps the four characters from
            // index 61; a null, empty or shorter reply gives an empty string.
            cadena = PFultimo();
             if (!string.IsNullOrEmpty(cadena))
                if (cadena.Length >= 61) 
                   cadena = cadena.Substring(61, 4);
                else
                    cadena = string.Empty;
            else
                cadena = string.Empty;
            return cadena;
        }
        public override string UltimaFactura()
        {
            string cadena = PFestatus("N");
            //se agregó para mayor seguridad y evitar que retorne la cadena vacia
            for (int i= 0;cadena=="TO" && i <= 10000; cadena = PFestatus("N"))
            {
                Thread.Sleep(20);
                i = i + 20;
            }
            // Same wait as UltimoZ, then the invoice number is taken as eight characters from
            // index 43.
            cadena = PFultimo(); //ultimo mensaje de la impresora
             if (!string.IsNullOrEmpty(cadena))
               if (cadena.Length >= 43)
                  cadena = cadena.Substring(43, 8); //se extrae el valor numero de factura actual
              else
                   cadena = string.Empty;
            else
                cadena = string.Empty;
            return cadena;
        }

        public override string UltimaNC()
        {
            // Uses status "T" instead of "N"; the credit-note number is read as eight characters
            // from index 33.
            string cadena = PFestatus("T");
            //se agregó para mayor seguridad y evitar que retorne la cadena vacia
            for (int i = 0; cadena=="TO" && i <= 10000; cadena = PFestatus("T"))
            {
                Thread.Sleep(20);
                i = i + 20;
            }
            cadena = PFultimo(); //ultimo mensaje de la impresora
            if (!string.IsNullOrEmpty(cadena))
               if (cadena.Length >= 33)
                   cadena = cadena.Substring(33, 8); //se extrae el numero de la nota de credito actual
               else
                   cadena = string.Empty;
                else
                   cadena = string.Empty;
            return cadena;
        }
        public override string SerialImpre()
        {
            // Polls the serial query with the same "TO" wait, then takes ten characters from index
            // 10 of the last reply.
            string cadena = PFSerial();
            for (int i = 0; cadena == "TO" && i <= 10000;cadena=PFSerial())
            {
                Thread.Sleep(20);
                i = i + 20;
            }
            cadena = PFultimo();
            if (!string.IsNullOrEmpty(cadena))
               if (cadena.Length >= 10)
                   cadena = cadena.Substring(10, 10);
               else
                   cadena = string.Empty;
            else
                cadena = string.Empty;
            return cadena;
            
        }

        /// <summary>
        /// The connection counts as live only if a status query answers "OK", with no retry on
        /// "TO".
        /// </summary>
        public override bool ProbarConexion()
        {
            return PFestatus("N") == "OK";
        }

        public override bool PermiteRecargoGlobal()
        {
            return false;
        }
        #endregion



        /// <summary>
        /// Reports the drawer as opened without sending PFGaveta.
        /// </summary>
        public override bool AbrirGaveta()
        {
            return true;
        }

        /// <summary>
        /// Caps the comment at 150 characters and prints it as fiscal text in 50-character chunks:
        /// 120 characters print as 50, 50 and 20; an empty line prints nothing.
        /// </summary>
        public override bool RenglonesComentario(string linea)
        {
            int filam = 0;
            if (linea.Length > 150)
                linea = linea.Substring(0, 150);
            for (int i = 0; i < linea.Length; i++)
            {
                if (i % 50 == 0)//cada 50 caracteres
                {
                    string wdes = string.Empty;
                    // filam keeps the start of the next chunk, and the length is the smaller of 50
                    // and what remains from i.
                    wdes = linea.Substring(filam, linea.Length - i >= 50 ? 50 : linea.Length - i);
                    string respuesta = PFTfiscal(wdes);
                    filam = i + 50;

                }
            }
            return true;
        }

        public override bool ManejaComentario()
        {
            return true;
        }

        
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            //ANADADIO PARA SOPORTAR XML
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument xmlDoc = XDocument.Parse(comentario);
                System.Collections.Generic.IEnumerable<XElement> descendants = xmlDoc.Element("custom").Descendants("P501")
                    .Descendants("linea");
                foreach (var item in descendants)
                {
                    PFTfiscal(item.Value);
                }

            }else
            {
                // Otherwise each non-empty field prints as its own line in this order; num_fac is
                // not printed.
                if (comentario != string.Empty) PFTfiscal(comentario);
                if (vendedor != string.Empty) PFTfiscal(vendedor);
                if (turno != string.Empty) PFTfiscal(turno);
                if (caja != string.Empty) PFTfiscal(caja);
                if (sucursal != string.Empty) PFTfiscal(sucursal);
                if (supervisor != string.Empty) PFTfiscal(supervisor);
                if (items != string.Empty) PFTfiscal(items);
            }
        }

        public override bool ManejaComentarioFinal()
        {
            return true;
        }

        /// <summary>
        /// Mirrors the invoice partial close, with the label "Descuento Global" and the same
        /// complement encoding.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            if (descuento != 0)
                PFDescuento("Descuento Global", devolverDescuentoString(descuento));
            return PFparcial() == "OK";
        }

        public override short TipoComentarioRenglon()
        {
            return 3;//es de tipo NO FISCAL!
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

        public override string TotalFactEnCurso()
        {
            return "";
        }

        /// <summary>
        /// These four members throw NotImplementedException, so callers must not reach them for
        /// this printer.
        /// </summary>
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
    }

    

}
