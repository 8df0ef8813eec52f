/*
 * Turns the abstract Impresora operations into commands for a printer driven by an ActiveX control
 * on a form that each instance creates. Every method that talks to the device follows one pattern:
 * re-enter itself on the form's thread when needed, wait out the control's busy state, close and
 * reopen the port with fixed baud rate and protocol settings, add the positional fields, send, and
 * wait again. Amounts travel as digit strings with no decimal separator, built by
 * devolverCatidadEnString and read back by devolverDecimalDeString, and rates become group codes
 * through devolverTasa. CierreFacturaParcialInterno and CierreDevolucionParcial read group
 * subtotals from the printer's reply and turn percentages into separate global discount and
 * surcharge commands through descuentoG and recargaG. The fields resp, lcadena and puerto are
 * shared by all calls on an instance.
 */
using System;
using System.Collections.Generic;
using AxTorvaLix;
using System.Windows.Forms;
using System.Xml.Linq;
using System.Linq;
using TorvaLix;

namespace Impresora
{
    /// <summary>
    /// Driver for the printer through the TorvaLix ActiveX control hosted on
    /// FrmImpresoraOCX. Every printer call must run on the thread that owns that form. Each command
    /// is built as an ordered list of data fields followed by one SendCommand.
    /// </summary>
    public class MivolixT88TMFI : Impresora
    {
        #region variables privadas
        /// <summary>
        /// Holds the group code from the most recent devolverTasa call that parsed its input. It is
        /// public, and devolverTasa returns it unchanged when the rate text does not parse, so it
        /// can carry over from an earlier line; it stays null until the first successful parse.
        /// </summary>
        public string lcadena;
        public bool port_status;
        /// <summary>
        /// Result slot shared by most command methods. descuentoG, recargaG, cerrar,
        /// CierreFacturaFinal, AnularFactura and AbrirGaveta declare a local of the same name, so
        /// their outcome never reaches this field.
        /// </summary>
        private bool resp;
        /// <summary>
        /// Port reapplied by every command before OpenPort. It starts at COM1 and is changed only
        /// by the string constructor, so the parameterless constructor always talks to COM1.
        /// </summary>
        private TxCommPort puerto = TxCommPort.DEVICE_COM1;
        #endregion

        /// <summary>
        /// The form that hosts the control and owns its thread, created with each driver instance.
        /// Control.InvokeRequired is false while the form has no window handle, and calls then run
        /// directly on the caller's thread.
        /// </summary>
        public FrmImpresoraOCX Formaocx = new FrmImpresoraOCX();

        #region Constructores
        /// <summary>
        /// Opens nothing. The first command method opens the port itself, using the default COM1 in
        /// puerto.
        /// </summary>
        public  MivolixT88TMFI()
        {
        }

        /// <summary>
        /// Configures the port from the caller's name, compared case-insensitively with the enum
        /// names DEVICE_COM1 to DEVICE_COM3. A name that matches none leaves CommPort unchanged.
        /// Every other method reopens the port on the one chosen here, or on COM1 if none was
        /// chosen.
        /// </summary>
        public MivolixT88TMFI(string puertoPasar)
        {
            // This constructor does not check InvokeRequired, so it touches the control on
            // whichever thread builds the driver. A null puertoPasar throws at ToUpper below.
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            // A fixed pause followed by polling CtlState every 100 ms until it leaves the busy
            // state. The same pair appears before every command, and the loop has no time limit.
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            // The port is closed before BaudRate, ProtocolType and CommPort are set, and opened
            // again only after all three are in place.
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            // Each check upper-cases both sides, so "com2" and "DEVICE_COM2" both select
            // DEVICE_COM2 and also store it in puerto for later commands.
            if (puertoPasar.ToUpper() == TxCommPort.DEVICE_COM1.ToString().ToUpper()) objFiscal.CommPort = puerto = TxCommPort.DEVICE_COM1;
            if (puertoPasar.ToUpper() == TxCommPort.DEVICE_COM2.ToString().ToUpper()) objFiscal.CommPort = puerto = TxCommPort.DEVICE_COM2;
            if (puertoPasar.ToUpper() == TxCommPort.DEVICE_COM3.ToString().ToUpper()) objFiscal.CommPort = puerto = TxCommPort.DEVICE_COM3;
            // Later methods close and reopen the port anyway, so what matters after this point is
            // only the value kept in puerto.
            objFiscal.OpenPort();
        }

        #endregion

        #region metodos privados

        /// <summary>
        /// Sends one global discount line. The fields are: the two-character command code, the
        /// two-character second field (0x00,0x00), three empty fields, descripcion, monto and tasa.
        /// monto must already be in the two-decimal digit form, for example "1000" for 10.00, and
        /// tasa is the group code "0" to "3" that CierreFacturaParcialInterno passes.
        /// </summary>
        private bool descuentoG(string descripcion, string monto, string tasa)
        {
            // When called off the form's thread, the method queues a call to itself on that
            // thread. EndInvoke then blocks until that call finishes and unboxes its bool, so the
            // caller still gets a synchronous result.
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return descuentoG(descripcion, monto, tasa);
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
 
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            // The port is closed and reopened on the configured port before every command, so no
            // earlier port state is relied upon.
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();

            // Waits after OpenPort so fields are not added while the control is still busy
            // opening.
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            // Fields are positional: the command code goes first and the second field next, and
            // the empty strings below keep descripcion, monto and tasa at the positions the
            // command expects.
            string temporal = new string(new char[] { (char)0x0A, (char)0x04 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            temporal = "";
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(descripcion);
            objFiscal.AddDataField(monto);
            objFiscal.AddDataField(tasa);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            // An extra half-second pause between the final busy check and SendCommand.
            System.Threading.Thread.Sleep(500);

            bool resp = objFiscal.SendCommand();

            // Waiting after the send keeps the next command, which starts by closing the port,
            // from running while this one is still in progress.
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        /// <summary>
        /// Sends one global surcharge line with the same field layout and arguments as descuentoG.
        /// The only difference is the second field.
        /// </summary>
        private bool recargaG(string descripcion, string monto, string tasa)
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return recargaG(descripcion, monto, tasa);
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();

            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x0A, (char)0x04 });
            objFiscal.AddDataField(temporal);
            // (0x00,0x01) here, compared with (0x00,0x00) in descuentoG, is the only field that
            // differs between the two commands.
            temporal = new string(new char[] { (char)0x00, (char)0x01 });
            objFiscal.AddDataField(temporal);
            temporal = "";
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(descripcion);
            objFiscal.AddDataField(monto);
            objFiscal.AddDataField(tasa);

            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            System.Threading.Thread.Sleep(500);

            bool resp = objFiscal.SendCommand();

            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        /// <summary>
        /// Sends the closing command: the command code, the second field (0x00,0x01) and six empty
        /// fields. CierreDevolucion calls it after printing the closing comment, and
        /// CierreFacturaFinal sends the same fields inline.
        /// </summary>
        private bool cerrar()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return cerrar();
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            // ProbarConexion reopens the port and sends its own command on the same control, so it
            // runs before any field of this command is added. A failed test throws and nothing
            // else is sent.
            if (!ProbarConexion()) throw new Exception("Error en la conexión");
            string temporal = new string(new char[] { (char)0x0A, (char)0x06 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x01 });
            objFiscal.AddDataField(temporal);
            temporal = "";
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);

            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            bool resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            return resp;
        }

        /// <summary>
        /// Formats an amount as digits without a separator, using 2 or 4 fractional digits. For
        /// example 12.3456 with decimales 2 rounds to 12.35 and becomes "12" + "35" = "1235", and
        /// 1.5 with decimales 4 becomes "1" + "5000" = "15000". Any decimales other than 2 or 4
        /// rounds to four places but appends no fraction, so only the integer part is returned.
        /// Values outside the int range make the decimal-to-int casts throw OverflowException.
        /// </summary>
        public string devolverCatidadEnString(decimal valor, int decimales)
        {

            int parteEntera = 0;
            int parteDecimal = 0;

            //redoneo cantidad
            if (decimales == 2)
                valor = Math.Round(valor, 2);
            else
                valor = Math.Round(valor, 4);


            //obtengo parte entera
            parteEntera = (int)Decimal.Truncate(valor);
            string retorno;

            // Moves the rounded fraction into whole units: 0.35 × 100 = 35 for two places, 0.5 ×
            // 10000 = 5000 for four.
            int multiplicador = (decimales == 2) ? 100 : 10000;

            // Subtracting the integer part leaves only the fraction, and truncation is exact here
            // because valor was already rounded to the same number of places.
            parteDecimal = (int)Decimal.Truncate((valor - parteEntera) * multiplicador);

            retorno = parteEntera.ToString();

            // The zero-padded format keeps leading zeros in the fraction: 12.05 gives "12" + "05"
            // = "1205", where unpadded text would give "125", which reads back as 1.25.
            if (decimales == 2)
                retorno += string.Format("{0:00}", parteDecimal);

            if (decimales == 4)
                retorno += string.Format("{0:0000}", parteDecimal);
 
            return retorno;
        }

        /// <summary>
        /// Reverse of the two-decimal format: the last two characters become the fraction. For
        /// example "12345" becomes "123.45". Convert.ToDecimal uses the invariant culture, so the
        /// dot is taken as the decimal separator under any culture. A string
        /// shorter than two characters makes Substring throw, which is why callers check Length
        /// &gt; 1 first.
        /// </summary>
        public decimal devolverDecimalDeString(string valor)
        {
            valor = valor.Substring(0, valor.Length - 2) + "." + valor.Substring(valor.Length - 2, 2);
            return Convert.ToDecimal(valor, System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Maps a numeric rate to a group code. 12 or 16 gives "1", 8 or 9 gives "2", 7 or 22 gives
        /// "3", and any other number, such as 0 or 10, gives "0". Because the comparison is on
        /// decimals, "16.00" also matches 16.
        /// </summary>
        public string devolverTasa(string tasa)
        {
            decimal d_tasa;

            // decimal.TryParse uses the current culture. Text that does not parse skips the whole
            // mapping and returns lcadena as the last successful call left it.
            if (decimal.TryParse(tasa, out d_tasa))
            {
                if (d_tasa == 12 || d_tasa == 16)
                    lcadena = "1";
                else
                    if (d_tasa == 8 || d_tasa == 9)
                        lcadena = "2";
                    else
                        if (d_tasa == 7 || d_tasa == 22)
                            lcadena = "3";
                        else
                            lcadena = "0";
            }
 
            return lcadena;
        }

        #endregion

        #region Metodos generales implementados

        /// <summary>
        /// Fixed model name. No command is sent.
        /// </summary>
        public override string Modelo()
        {
            return "Mivolix TM-T88 Fi";
        }

        /// <summary>
        /// Opens an invoice. Optional XML in direccion replaces the customer fields, a connection
        /// test runs, and then the header command goes out. telefono and Nfact_profit are accepted
        /// but not sent. Any exception is rethrown as a plain Exception with the same message.
        /// </summary>
        public override Boolean EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                // The "<custom>" check is case-insensitive. When it matches, the whole direccion
                // must parse as XML whose root is custom, or Parse or Element will throw.
                if (direccion.ToLower().Contains("<custom>".ToLower()))
                {
                    XDocument xml = XDocument.Parse(direccion);
                    int i1 = 1;
                    // Descendants finds linea elements at any depth under any I502. The first
                    // three replace cliente, rif and direccion in that order, and any further
                    // lines are counted but ignored.
                    foreach (XElement parrafo in xml.Element("custom").Descendants("I502").Descendants("linea"))
                    {
                        if (i1 == 1) cliente = parrafo.Value;
                        else if (i1 == 2) rif = parrafo.Value;
                        else if (i1 == 3) direccion = parrafo.Value;
                        i1++;

                    }
                }

                // This test runs on the caller's thread before the delegate, and ProbarConexion
                // marshals itself. When the delegate re-enters EncabezadoFactura on the form's
                // thread, the test runs a second time.
                if (!ProbarConexion()) throw new Exception("Error en la conexión");
                // The command code is built outside the delegate. The delegate captures this
                // variable and reassigns it to the second field and then to empty text.
                string temporal = new string(new char[] { (char)0x0A, (char)0x01 });

                // Wrapping the body in a delegate lets the try/catch below cover both the
                // marshaled call and the direct path.
                Func<bool> asynccall = delegate
                {
                    if (Formaocx.InvokeRequired)
                    {
                        IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                        {
                            // The recursive call receives the already replaced cliente, rif and
                            // direccion, so the XML branch does not run again unless the third
                            // linea itself contains "<custom>".
                            return EncabezadoFactura(cliente, rif, direccion, telefono, Nfact_profit);
                        }));
                        return (bool)Formaocx.EndInvoke(AsyncThread);
                    }
                    AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
                    // The two half-second sleeps give a full second of pause before the first busy
                    // check, where most commands use 500 ms.
                    System.Threading.Thread.Sleep(500);
                    System.Threading.Thread.Sleep(500);
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.ClosePort();
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.CommPort = puerto;
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.OpenPort();
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    // The header goes out as 15 fields in this order: command code, second field,
                    // cliente, two empty fields, rif, direccion, then eight empty fields. Moving
                    // any line shifts every later field to another position.
                    objFiscal.AddDataField(temporal);
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    temporal = new string(new char[] { (char)0x00, (char)0x00 });
                    objFiscal.AddDataField(temporal);
                    objFiscal.AddDataField(cliente);
                    temporal = "";
                    objFiscal.AddDataField(temporal);
                    objFiscal.AddDataField(temporal);
                    objFiscal.AddDataField(rif);
                    objFiscal.AddDataField(direccion);
                    objFiscal.AddDataField(temporal);
                    objFiscal.AddDataField(temporal);
                    objFiscal.AddDataField(temporal);
                    objFiscal.AddDataField(temporal);
                    objFiscal.AddDataField("");
                    objFiscal.AddDataField("");
                    objFiscal.AddDataField("");
                    objFiscal.AddDataField("");
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    resp = objFiscal.SendCommand();

                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }

                    return resp;
                };
                return asynccall();
            }
            catch (Exception exMain)
            {
                // Only the message survives the rethrow: the original exception type, inner
                // exception and stack trace are not kept.
                throw new Exception(exMain.Message);
            }
        }

        /// <summary>
        /// This overload sends nothing to the printer and returns true.
        /// </summary>
        public override Boolean EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }
       
        /// <summary>
        /// Registers one sale line: command code, second field, four empty fields, descripcion,
        /// quantity and price with four decimals, and the group code from devolverTasa. codigo,
        /// descuento, montoDescuento and ComandoAux are not sent. Exceptions are rethrown with
        /// their message only.
        /// </summary>
        public override Boolean RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento,
            Dictionary<string, string> ComandoAux)
        {
            try
            {
                Func<bool> asynccall = delegate
                {
                    if (Formaocx.InvokeRequired)
                    {
                        IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                        {
                            return RenglonesFactura(tasa, cantidad, precio, descripcion, codigo, descuento, montoDescuento, ComandoAux);
                        }));
                        return (bool)Formaocx.EndInvoke(AsyncThread);
                    }
                    AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
                    // This method pauses 300 ms before the first busy check, where the other
                    // commands use 500 ms.
                    System.Threading.Thread.Sleep(300);
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.ClosePort();
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
                    objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
                    objFiscal.CommPort = puerto;
                    objFiscal.OpenPort();
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    string tempp4 = new string(new char[] { (char)0x0A, (char)0x02 });
                    objFiscal.AddDataField(tempp4);
                    tempp4 = new string(new char[] { (char)0x00, (char)0x00 });
                    objFiscal.AddDataField(tempp4);
                    tempp4 = "";
                    objFiscal.AddDataField(tempp4);
                    objFiscal.AddDataField(tempp4);
                    objFiscal.AddDataField(tempp4);
                    objFiscal.AddDataField(tempp4);
                    objFiscal.AddDataField(descripcion);
                    // Quantity 2 becomes "20000" and price 10.5 becomes "105000" through
                    // devolverCatidadEnString with four places.
                    objFiscal.AddDataField(devolverCatidadEnString(cantidad, 4));
                    objFiscal.AddDataField(devolverCatidadEnString(precio, 4));
                    // The tasa text is mapped, so "16" is sent as group "1". An unparseable rate
                    // sends whatever lcadena held from an earlier call.
                    objFiscal.AddDataField(devolverTasa(tasa));
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    resp = objFiscal.SendCommand();
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }

                    return resp;
                };
                return asynccall();
            }
            catch (Exception exMain)
            {
                throw new Exception(exMain.Message);
            }
        }

        /// <summary>
        /// Registers one return line with exactly the same fields as RenglonesFactura, second field
        /// included. DevuelveRenglon differs from it in both the second field and the rate
        /// handling.
        /// </summary>
        public override Boolean RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento,
            Dictionary<string, string> ComandoAux)
        {
            try
            {
                Func<bool> asynccall = delegate
                {
                    if (Formaocx.InvokeRequired)
                    {
                        IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                        {
                            return RenglonesDevolucion(tasa, cantidad, precio, descripcion, codigo, descuento, ComandoAux);
                        }));
                        return (bool)Formaocx.EndInvoke(AsyncThread);
                    }
                    AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
                    System.Threading.Thread.Sleep(500);
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.ClosePort();
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
                    objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
                    objFiscal.CommPort = puerto;
                    objFiscal.OpenPort();
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    string tempp4 = new string(new char[] { (char)0x0A, (char)0x02 });
                    objFiscal.AddDataField(tempp4);
                    tempp4 = new string(new char[] { (char)0x00, (char)0x00 });
                    objFiscal.AddDataField(tempp4);
                    tempp4 = "";
                    objFiscal.AddDataField(tempp4);
                    objFiscal.AddDataField(tempp4);
                    objFiscal.AddDataField(tempp4);
                    objFiscal.AddDataField(tempp4);
                    objFiscal.AddDataField(descripcion);
                    objFiscal.AddDataField(devolverCatidadEnString(cantidad, 4));
                    objFiscal.AddDataField(devolverCatidadEnString(precio, 4));
                    objFiscal.AddDataField(devolverTasa(tasa));
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    resp = objFiscal.SendCommand();
                    while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
                    {
                        System.Threading.Thread.Sleep(100);
                    }

                    return resp;
                };
                return asynccall();
            }
            catch (Exception exMain)
            {
                throw new Exception(exMain.Message);
            }

        }

        /// <summary>
        /// Both entry points forward to CierreFacturaParcialInterno with an empty footer message.
        /// </summary>
        public override Boolean CierreFacturaParcial3085(Decimal descuento, Decimal recargo, Decimal montoDdescuento, Decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override Boolean CierreFacturaParcial(Decimal descuento, Decimal recargo, Decimal montoDdescuento, Decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Sends a subtotal query, reads the group amounts from the reply, and for each group with
        /// a positive amount sends a global discount and then a global surcharge computed as a
        /// percentage of it. descuento and recargo are percentages; montoDescuento and montoRecargo
        /// are not used. The result is true only if every discount and surcharge command that was
        /// sent succeeded.
        /// </summary>
        public override Boolean CierreFacturaParcialInterno(Decimal descuento, Decimal recargo, Decimal montoDescuento, Decimal montoRecargo, string MensajeFooter)
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return CierreFacturaParcial(descuento, recargo, montoDescuento, montoRecargo);
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string tempp4 = new string(new char[] { (char)0x0A, (char)11 });
            objFiscal.AddDataField(tempp4);
            tempp4 = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(tempp4);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            // The subtotal command's own result is ignored and resp is set to true, so the return
            // value reflects only the discount and surcharge commands that follow.
            objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = true;

            // Extra fields 2, 4, 7 and 10 of the reply hold group amounts in digit form. For
            // example "10000" reads as 100.00, and with descuento 10 gives 10.00, which is then
            // sent as "1000". The Length > 1 guard skips fields too short for
            // devolverDecimalDeString, and a percentage of zero or less yields no command.
            Decimal df1 = (objFiscal.GetExtraField(2).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(2)) * descuento / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal df2 = (objFiscal.GetExtraField(4).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(4)) * descuento / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal df3 = (objFiscal.GetExtraField(7).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(7)) * descuento / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal df4 = (objFiscal.GetExtraField(10).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(10)) * descuento / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal rf1 = (objFiscal.GetExtraField(2).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(2)) * recargo / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal rf2 = (objFiscal.GetExtraField(4).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(4)) * recargo / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal rf3 = (objFiscal.GetExtraField(7).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(7)) * recargo / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal rf4 = (objFiscal.GetExtraField(10).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(10)) * recargo / 100), 2, MidpointRounding.AwayFromZero) : 0);

            // Each call sits to the left of && so it always runs: one failed group does not stop
            // the others from being sent, but it still makes the final result false.
            resp = (df1 > 0 ? descuentoG("Descuento Global", devolverCatidadEnString(df1, 2), "0") : true) && resp;
            resp = (df2 > 0 ? descuentoG("Descuento Global", devolverCatidadEnString(df2, 2), "1") : true) && resp;
            resp = (df3 > 0 ? descuentoG("Descuento Global", devolverCatidadEnString(df3, 2), "2") : true) && resp;
            resp = (df4 > 0 ? descuentoG("Descuento Global", devolverCatidadEnString(df4, 2), "3") : true) && resp;

            // Surcharges are computed from the same extra fields, read above before the discount
            // lines were sent, because each send replaces them.
            // The group codes "0" to "3" passed here are in the same order as extra fields 2, 4, 7
            // and 10.
            resp = (rf1 > 0 ? recargaG("Recargo Global", devolverCatidadEnString(rf1, 2), "0") : true) && resp;
            resp = (rf2 > 0 ? recargaG("Recargo Global", devolverCatidadEnString(rf2, 2), "1") : true) && resp;
            resp = (rf3 > 0 ? recargaG("Recargo Global", devolverCatidadEnString(rf3, 2), "2") : true) && resp;
            resp = (rf4 > 0 ? recargaG("Recargo Global", devolverCatidadEnString(rf4, 2), "3") : true) && resp;

            return resp;
        }

        /// <summary>
        /// Applies the same subtotal query and per-group discount and surcharge logic as
        /// CierreFacturaParcialInterno, for a return document.
        /// </summary>
        public override Boolean CierreDevolucionParcial(Decimal descuento, Decimal recargo, Decimal montoDescuento, Decimal montoRecargo)
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return CierreDevolucionParcial(descuento, recargo, montoDescuento, montoRecargo);
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = true;
            string tempp4 = new string(new char[] { (char)0x0A, (char)11 });
            objFiscal.AddDataField(tempp4);
            tempp4 = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(tempp4);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            Decimal df1 = (objFiscal.GetExtraField(2).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(2)) * descuento / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal df2 = (objFiscal.GetExtraField(4).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(4)) * descuento / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal df3 = (objFiscal.GetExtraField(7).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(7)) * descuento / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal df4 = (objFiscal.GetExtraField(10).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(10)) * descuento / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal rf1 = (objFiscal.GetExtraField(2).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(2)) * recargo / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal rf2 = (objFiscal.GetExtraField(4).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(4)) * recargo / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal rf3 = (objFiscal.GetExtraField(7).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(7)) * recargo / 100), 2, MidpointRounding.AwayFromZero) : 0);
            Decimal rf4 = (objFiscal.GetExtraField(10).Length > 1 ? Math.Round((this.devolverDecimalDeString(objFiscal.GetExtraField(10)) * recargo / 100), 2, MidpointRounding.AwayFromZero) : 0);

            // The first line assigns resp directly instead of combining it; since resp was set to
            // true just before, the result is the same as the combined form used for the other
            // groups.
            resp = df1 > 0 ? descuentoG("Descuento Global", devolverCatidadEnString(df1, 2), "0") : true;
            resp = (df2 > 0 ? descuentoG("Descuento Global", devolverCatidadEnString(df2, 2), "1") : true) && resp;
            resp = (df3 > 0 ? descuentoG("Descuento Global", devolverCatidadEnString(df3, 2), "2") : true) && resp;
            resp = (df4 > 0 ? descuentoG("Descuento Global", devolverCatidadEnString(df4, 2), "3") : true) && resp;

            resp = (rf1 > 0 ? recargaG("Recargo Global", devolverCatidadEnString(rf1, 2), "0") : true) && resp;
            resp = (rf2 > 0 ? recargaG("Recargo Global", devolverCatidadEnString(rf2, 2), "1") : true) && resp;
            resp = (rf3 > 0 ? recargaG("Recargo Global", devolverCatidadEnString(rf3, 2), "2") : true) && resp;
            resp = (rf4 > 0 ? recargaG("Recargo Global", devolverCatidadEnString(rf4, 2), "3") : true) && resp;

            return resp;
        }

        /// <summary>
        /// Registers a single cash payment and then closes the document. It returns 1 when both
        /// sends succeed and 0 otherwise. tipo, the customer and staff strings, and formPago are
        /// not sent.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal,
            string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // The marshaled call returns the int result boxed, and EndInvoke's result is cast back
            // to int.
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<int>(() =>
                {
                    return CierreFacturaFinal(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, formPago);
                }));
                return (int)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();

            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            // Blank change becomes "0". A null vuelto throws at Trim.
            if (string.IsNullOrEmpty(vuelto.Trim())) vuelto = "0";

            string temporal = new string(new char[] { (char)0x0A, (char)0x05 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            temporal = "";
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField("Efectivo");
            // The payment amount is change plus total paid: vuelto "5" with totalPag 95.50 gives
            // 100.50 and is sent as "10050". Convert.ToDecimal reads vuelto with the current
            // culture.
            objFiscal.AddDataField(devolverCatidadEnString(Convert.ToDecimal(vuelto) + totalPag, 2));

            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            bool resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            // The connection test runs between the payment and the closing command. If it fails,
            // the exception is thrown after the payment has already been sent.
            if (!ProbarConexion()) throw new Exception("Error en la conexión");
            // These closing fields match cerrar's, and the send sits to the left of && so it runs
            // even when the payment failed.
            temporal = new string(new char[] { (char)0x0A, (char)0x06 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x01 });
            objFiscal.AddDataField(temporal);
            temporal = string.Empty;
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = objFiscal.SendCommand() && resp;

            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
 
            return resp ? 1 : 0;
        }

        /// <summary>
        /// Opens a return document. It applies the same XML replacement as EncabezadoFactura and,
        /// after the customer fields, sends the serial, Nfact_profit, and the date and time cut
        /// from fechafact. telefono and Ndevol are not sent, and this method has no try/catch
        /// wrapper.
        /// </summary>
        public override Boolean EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial,
            string Ndevol)
        {
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xml = XDocument.Parse(direccion);
                int i1 = 1;
                foreach (XElement parrafo in xml.Element("custom").Descendants("I502").Descendants("linea"))
                {
                    if (i1 == 1) cliente = parrafo.Value;
                    else if (i1 == 2) rif = parrafo.Value;
                    else if (i1 == 3) direccion = parrafo.Value;
                    i1++;

                }
            }
 
            // The XML is parsed before marshaling, so the call on the form's thread receives the
            // replaced values.
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return EncabezadoDevolucion(cliente, rif, direccion, telefono, Nfact_profit, fechafact, serial, Ndevol);
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            // The connection test is done after the port is opened but before any field is added,
            // because it sends its own command on the control.
            if (!ProbarConexion()) throw new Exception("Error en la conexión");
            string temporal = new string(new char[] { (char)0x0A, (char)0x01 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x04 });
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(cliente);
            temporal = "";
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(rif);
            objFiscal.AddDataField(direccion);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);

            // Positions after direccion are the same as in the invoice header, and these four
            // fields take the last four of the 15 slots.
            objFiscal.AddDataField(serial);
            objFiscal.AddDataField(Nfact_profit);
            // fechafact must be at least 16 characters long: the first ten become the date field
            // and the five starting at index 11 become the time, so the character at index 10 is
            // skipped. Shorter text makes Substring throw.
            objFiscal.AddDataField(fechafact.Substring(0, 10));
            objFiscal.AddDataField(fechafact.Substring(11, 5));
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        public override Boolean EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol,
            string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }


        /// <summary>
        /// Prints the closing comment with an empty comentario, supervisor and items, and then
        /// sends the closing command through cerrar. Only cerrar's result is returned, because
        /// imprimeComentarioFinal returns nothing.
        /// </summary>
        public override Boolean CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno,
           string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            imprimeComentarioFinal(string.Empty, vendedor, turno, num_fac, caja, sucursal, string.Empty, string.Empty);
            return cerrar();
        }

        /// <summary>
        /// Sends a two-field report command with no data fields.
        /// </summary>
        public override Boolean ReporteZ()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return ReporteZ();
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x008, (char)0x01 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        /// <summary>
        /// Sends the same sequence as ReporteZ; only the second character of the command code
        /// differs.
        /// </summary>
        public override Boolean ReporteX()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return ReporteX();
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x008, (char)0x02 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        /// <summary>
        /// Capability flags read by callers: a closing comment is supported
        /// (imprimeComentarioFinal), and per-line comments are not.
        /// </summary>
        public override Boolean ManejaComentarioFinal() { return true; }

        public override Boolean ManejaComentario() { return false; }

        /// <summary>
        /// Fixed value 1 reported to callers. Nothing is sent.
        /// </summary>
        public override short TipoComentarioRenglon() { return 1; }

        /// <summary>
        /// Sends a two-field cancel command with no data fields and returns the result of
        /// SendCommand.
        /// </summary>
        public override Boolean AnularFactura()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return AnularFactura();
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temp = new string(new char[] { (char)0x0A, (char)0x07 });
            objFiscal.AddDataField(temp);
            temp = new string(new char[] { (char)0x00, (char)0x01 });
            objFiscal.AddDataField(temp);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            bool resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        #endregion

        #region no implementados

        /// <summary>
        /// Return line with four-decimal quantity and price and the raw tasa text. Unlike
        /// RenglonesDevolucion, the rate is not mapped through devolverTasa, so the caller must
        /// pass a group code.
        /// </summary>
        public override Boolean DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            // The delegate has no try/catch around it, so exceptions reach the caller unchanged.
            Func<bool> asynccall = delegate
            {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return DevuelveRenglon(tasa, cantidad, precio, descripcion, codigo, descuento);
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread); 
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x0A, (char)0x02 });
            objFiscal.AddDataField(temporal);
            // The second field here is (0x00,0x01), while RenglonesDevolucion sends (0x00,0x00)
            // for its return lines.
            temporal = new string(new char[] { (char)0x00, (char)0x01 });
            objFiscal.AddDataField(temporal);
            temporal = "";
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            objFiscal.AddDataField(temporal);
            temporal = descripcion;
            objFiscal.AddDataField(temporal);
            temporal = devolverCatidadEnString(cantidad, 4);
            objFiscal.AddDataField(temporal);
            temporal = devolverCatidadEnString(precio, 4);
            objFiscal.AddDataField(temporal);
            temporal = tasa;
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
            }; 
           return asynccall();
        }

        /// <summary>
        /// Starts a non-fiscal document after a connection test. Lines are then added with
        /// RenglonDocumentoNOFiscal and the document is ended with CierreDocumentoNOFiscal.
        /// </summary>
        public override Boolean AbreDocumentoNOFiscal()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return AbreDocumentoNOFiscal();
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            if (!ProbarConexion()) throw new Exception("Error en la conexión");
            string temporal = new string(new char[] { (char)0x0E, (char)0x01 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        public override Boolean RenglonDocumentoNOFiscal(string linea)
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return RenglonDocumentoNOFiscal(linea);
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x0E, (char)0x02 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            // The text line is the only data field, sent after the command code and second field.
            objFiscal.AddDataField(linea);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        /// <summary>
        /// Sends only the command code and second field; the linea argument is not sent.
        /// </summary>
        public override Boolean CierreDocumentoNOFiscal(string linea)
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return CierreDocumentoNOFiscal(linea);
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x0E, (char)0x06 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x01 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            resp = objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return resp;
        }

        /// <summary>
        /// Capability flags read by callers: partial returns and global discounts and surcharges
        /// are supported, and per-line discounts are not.
        /// </summary>
        public override Boolean CapacidadDevuelveRparcial() { return true; }

        public override Boolean PermiteDescGlobal() { return true; }

        public override Boolean PermiteDescRenglon() { return false; }

        public override Boolean PermiteRecargoGlobal() { return true; }

        /// <summary>
        /// Prints the closing comment block. In plain mode it sends the comment and the non-empty
        /// staff fields; in XML mode it sends each P502 linea. Empty fields are then added so the
        /// block usually totals 30 data fields. The send result is not reported.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            if (Formaocx.InvokeRequired)
            {
                // The method returns nothing, so it is wrapped in a Func<string> that returns
                // comentario only to have a delegate for BeginInvoke. EndInvoke just waits for it
                // to finish.
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<string>(() =>
                {
                    imprimeComentarioFinal(comentario, vendedor, turno, num_fac, caja, sucursal, supervisor, items);
                    return comentario;
                }));
                Formaocx.EndInvoke(AsyncThread);
                return;
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            if (!ProbarConexion()) throw new Exception("Error en la conexión");
            // The second character of the command code is the letter 'P', written as a char
            // literal rather than as a hex value.
            string tempp4 = new string(new char[] { (char)0x0A, (char)'P' });
            objFiscal.AddDataField(tempp4);
            tempp4 = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(tempp4);
            tempp4 = "";
            // largo_max counts the empty fields still needed to reach 30. In plain mode, the 28
            // start already covers comentario and num_fac.
            int largo_max = 28;

            // XML mode starts at 30 because neither comentario nor num_fac is sent separately;
            // only the linea elements are.
            if (comentario.ToLower().Contains("<custom>"))
            {
                largo_max = 30;
                XDocument xml = XDocument.Parse(comentario);
                foreach (XElement parrafo in xml.Element("custom").Descendants("P502").Descendants("linea"))
                {
                    objFiscal.AddDataField(parrafo.Value);
                    // Each linea uses one slot: 4 lines leave 26 empty fields. With more than 30
                    // lines the padding loop does not run and the block is longer than 30 fields.
                    largo_max -= 1;
                }
            }
            else
            {
                // An empty comentario is not sent, so its slot is added back to the padding count.
                if (comentario != string.Empty) objFiscal.AddDataField(comentario);
                else largo_max += 1;

                // num_fac is always sent, even when it is empty, and is not subtracted because the
                // base of 28 already counts it. For example, with no comentario and only vendedor
                // set: 29 − 1 = 28 empty fields, plus num_fac and vendedor, gives 30.
                objFiscal.AddDataField(num_fac);
                if (vendedor != string.Empty)
                {
                    objFiscal.AddDataField(vendedor);
                    largo_max -= 1;
                }

                if (turno != string.Empty)
                {
                    objFiscal.AddDataField(turno);
                    largo_max -= 1;
                }

                if (caja != string.Empty)
                {
                    objFiscal.AddDataField(caja);
                    largo_max -= 1;
                }

                if (sucursal != string.Empty)
                {
                    objFiscal.AddDataField(sucursal);
                    largo_max -= 1;
                }

                if (supervisor != string.Empty)
                {
                    objFiscal.AddDataField(supervisor);
                    largo_max -= 1;
                }

                if (items != string.Empty)
                {
                    objFiscal.AddDataField(items);
                    largo_max -= 1;
                }
            }


            // The loop does nothing when largo_max is zero or less.
            for (int i1 = 1; i1 <= largo_max; i1++)
            {
                objFiscal.AddDataField(tempp4);
            }

            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            // The SendCommand result is discarded, so a failed comment never reaches
            // CierreDevolucion's return value.
            objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
        }

        /// <summary>
        /// Sends nothing and reports success.
        /// </summary>
        public override Boolean RenglonesComentario(string linea) { return true; } 

        /// <summary>
        /// Sends a two-field query and returns extra field 2 of the reply as the serial.
        /// </summary>
        public override string SerialImpre()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<string>(() =>
                {
                    return SerialImpre();
                }));
                return (string)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x04, (char)0x02 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            // The result of SendCommand is ignored, so this reads extra field 2 even when the
            // query failed.
            return objFiscal.GetExtraField(2);
        }

        /// <summary>
        /// UltimaFactura, UltimaNC and UltimoZ all send this same two-field query; they differ only
        /// in which extra field of the reply they return (2, 3 and 1).
        /// </summary>
        public override string UltimaFactura()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<string>(() =>
                {
                    return UltimaFactura();
                }));
                return (string)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x08, (char)0x30 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            return objFiscal.GetExtraField(2);
        }

        public override string UltimaNC()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<string>(() =>
                {
                    return UltimaNC();
                }));
                return (string)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x08, (char)0x30 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            // Returns extra field 3 of the reply to the shared query.
            return objFiscal.GetExtraField(3);
        }

        public override string UltimoZ()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<string>(() =>
                {
                    return UltimoZ();
                }));
                return (string)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x08, (char)0x30 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.SendCommand();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }

            // Returns extra field 1 of the reply to the shared query.
            return objFiscal.GetExtraField(1);
        }

        /// <summary>
        /// Reopens the port and sends a two-field status command. Success is judged from LastError
        /// rather than from SendCommand's return value. The six methods that call it before their
        /// own command all reopen the port twice.
        /// </summary>
        public override Boolean ProbarConexion()
        {
            Func<bool> asynccall = delegate
            {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return ProbarConexion();
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x00, (char)0x01 });
            objFiscal.AddDataField(temporal);
            temporal = new string(new char[] { (char)0x00, (char)0x00 });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.SendCommand();
            // There is no busy wait after this send; callers that continue start with their own
            // wait before adding fields.
            if (objFiscal.LastError == TxErrorType.IO_ERROR_NONE) return true; else return false;
            };
            return asynccall();
        }

        /// <summary>
        /// Sends a single-field command with no second field. The result of SendCommand is returned
        /// without waiting for the control to leave the busy state.
        /// </summary>
        public override Boolean AbrirGaveta()
        {
            if (Formaocx.InvokeRequired)
            {
                IAsyncResult AsyncThread = Formaocx.BeginInvoke(new Func<bool>(() =>
                {
                    return AbrirGaveta();
                }));
                return (bool)Formaocx.EndInvoke(AsyncThread);
            }
            AxMivolixFPHostControl objFiscal = Formaocx.axMivolixFPHostControl;
            System.Threading.Thread.Sleep(500);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.ClosePort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            objFiscal.BaudRate = TxBaudRate.COMM_BAUD_RATE_11520;
            objFiscal.ProtocolType = TxProtocolType.FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO;
            objFiscal.CommPort = puerto;
            objFiscal.OpenPort();
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            string temporal = new string(new char[] { (char)0x00, (char)0x7b });
            objFiscal.AddDataField(temporal);
            while (objFiscal.CtlState == TxFiscalState.OPOS_FPTR_CS_BUSY)
            {
                System.Threading.Thread.Sleep(100);
            }
            bool resp = objFiscal.SendCommand();
            return resp;
        }

        /// <summary>
        /// Sends nothing and returns true.
        /// </summary>
        public override Boolean ReimprimirFactura(string sNumeroFiscal) 
        {
            return true; 
        }


        /// <summary>
        /// Sends nothing and returns true.
        /// </summary>
        public override Boolean ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            return true;
        }

        /// <summary>
        /// Capability flags: reprinting is reported as unsupported for both invoices and credit
        /// notes.
        /// </summary>
        public override Boolean ReimprimeFactura()
        {
            return false;
        }

        public override Boolean ReimprimeNotaDeCredito()
        {
            return false;
        }

        /// <summary>
        /// Capability flag: full per-line discounts are reported as unsupported.
        /// </summary>
        public override Boolean Permite100x100DescRenglon()
        {
            return false;
        }

        /// <summary>
        /// Fixed value 3 reported to callers; devolverCatidadEnString is still called with four
        /// places for quantities.
        /// </summary>
        public override int DecimalesCantidad()
        {
            return 3;
        }

        #endregion





        /// <summary>
        /// Returns empty text without querying the printer.
        /// </summary>
        public override String TotalFactEnCurso()
        {
            return "";
        }

        /// <summary>
        /// Returns empty text; no command is sent.
        /// </summary>
        public override string Modelo2()
        {
            return string.Empty;
        }

        /// <summary>
        /// Reports success without sending any command.
        /// </summary>
        public override bool LimpiaBuffer()
        {
            return true;
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override bool ErrorEstatus()
        {
            throw new NotImplementedException();
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

    }
}
