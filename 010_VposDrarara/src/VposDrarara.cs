/*
 * Wraps a dllcredicard instance for card payments, reports and closes. The sale methods turn a
 * decimal amount into whole cents as text, call the matching terminal sale routine, and pass the
 * comma-separated reply to renombrarArchivo. That method renames the file named in the reply's
 * third field so the name carries the invoice number and a random suffix. Sale methods rethrow
 * failures wrapped in a new Exception, while void, report, copy, close and last-transaction calls
 * return the exception message as their result. The constructor fills a table of response codes
 * with a message and an action text for each.
 */
using System; 
using System.Collections.Generic;
using System.Linq;
using dllcredicard_;
using System.IO;

namespace VposDrarara
{
    public class VposDrarara
    {
        /// <summary>
        /// Rows of code, message and action, filled once by the constructor through llenarTabla.
        /// </summary>
        private List<tablaResultados> listTablaResultado;

        public struct tablaResultados
        {
            public string codigoSt;
            public string mensajeSt;
            public string accionSt;

            /// <summary>
            /// Arguments come in code, message, action order, matching the rows built in
            /// llenarTabla.
            /// </summary>
            public tablaResultados(string codigo, string mensaje, string accion)
            {
                codigoSt = codigo;
                accionSt = accion;
                mensajeSt = mensaje;
            }
        }

        /// <summary>
        /// A single terminal object per VposDrarara instance, shared by every operation below.
        /// </summary>
        dllcredicard_.dllcredicard crediCard = new dllcredicard_.dllcredicard();

        public VposDrarara()
        {
            listTablaResultado = new List<tablaResultados>();
            llenarTabla(ref listTablaResultado);
        }

        private void busquedaValor(string valorBusqueda)
        {
            IEnumerable<tablaResultados> query = listTablaResultado.Where(p => p.codigoSt == valorBusqueda);
        }

        /// <summary>
        /// Example: for cadena "00,x,voucher.txt" and invoice "123", datosCopia becomes "voucher"
        /// and a becomes "voucher_123_&lt;random&gt;.txt". If "voucher.txt" exists it is moved to
        /// that name, and the reply is returned with the old name replaced by the new one. A reply
        /// with fewer than three comma fields throws IndexOutOfRangeException, which the calling
        /// sale method wraps.
        /// </summary>
        private string renombrarArchivo(string cadena, string numeroFactura)
        {
            // The random suffix separates renames made for the same invoice number.
            Random rnd = new Random();
            string a;
            string b;

            // Everything from the first dot onward is dropped, so "a.b.txt" yields the base "a".
            string datosCopia = cadena.Split(',')[2];
            datosCopia = datosCopia.Split('.')[0];

            string aver = datosCopia.Split('.')[0];

            b = datosCopia.Split('.')[0];

            a = b + "_" + numeroFactura + '_' + rnd.Next().ToString() + ".txt";

            // When the file is absent, the response is returned as the terminal sent it.
            if (System.IO.File.Exists(cadena.Split(',')[2]))
            {
                // aver holds no dots at this point, so array[0] is aver itself and becomes base
                // plus ".txt".
                string[] array = aver.Split('.');

                array[0] += ".txt";
                // The existence check uses the full third field, but the move source is the base
                // plus ".txt", both relative to the current directory.
                File.Move(array[0], a);
                // Replace changes every occurrence of the old file name in the reply, not only the
                // third field.
                return cadena.Replace(array[0], a);
            }
            else
            {
                return cadena;
            }
        }

        public string procesoVenta(decimal monto, string numeroFactura)
        {
            try
            {
                string retorno = string.Empty;
                // Cents, cut rather than rounded: 12.349 becomes 1234.9, then 1234.
                monto = decimal.Truncate(monto * 100);
                string montoFinal = Convert.ToString(monto);
                retorno = crediCard.venta_("P", "P", "P", "P", montoFinal, "P");
                // A first field of "XX" skips the rename, and the caller receives the reply with
                // "SinArchivo" appended.
                if(retorno.Split(',')[0].Equals("XX"))
                {
                    return retorno + "SinArchivo"; 
                }
                return renombrarArchivo(retorno, numeroFactura);

            }
            catch (Exception ex)
            {
                // Callers get a plain Exception holding the method name and only the inner
                // message.
                throw new Exception("Error en: VposDrarara.procesoVenta. " + ex.Message);
            }
        }

        public string procesoVentaDebito(decimal monto, string numeroFactura)
        {
            try
            {
                string retorno = string.Empty;
                // Whole cents, as in procesoVenta: 12.5 becomes 1250.
                monto = decimal.Truncate(monto * 100);
                string montoFinal = Convert.ToString(monto);
                // Unlike procesoVenta, there is no "XX" check, so every reply goes through
                // renombrarArchivo.
                retorno = crediCard.ventad_("P", "P", "P", "P", montoFinal, "P");
                return renombrarArchivo(retorno, numeroFactura);

            }
            catch (Exception ex)
            {
                throw new Exception("Error en: VposDrarara.procesoVentaDebito. " + ex.Message);
            }
        }

        public string procesoVentaCredito(decimal monto, string numeroFactura)
        {
            try
            {
                string retorno = string.Empty;
                monto = decimal.Truncate(monto * 100);
                string montoFinal = Convert.ToString(monto);
                // Credit sale, with the same cents conversion and rename as the debit path.
                retorno = crediCard.ventac_("P", "P", "P", "P", montoFinal, "P");
                return renombrarArchivo(retorno, numeroFactura);
            }
            catch (Exception ex)
            {
                throw new Exception("Error en: VposDrarara.procesoVentaCredito. " + ex.Message);
            }
        }

        public string procesoVentaCreditoAmex(decimal monto, string numeroFactura)
        {
            try
            {
                string retorno = string.Empty;
                monto = decimal.Truncate(monto * 100);
                string montoFinal = Convert.ToString(monto);
                // Amex sale, handled the same way as the credit and debit paths.
                retorno = crediCard.ventaa_("P", "P", "P", "P", montoFinal, "P");
                return renombrarArchivo(retorno, numeroFactura);
            }
            catch (Exception ex)
            {
                throw new Exception("Error en: VposDrarara.procesoVentaCreditoAmex. " + ex.Message);
            }
        }
        /// <summary>
        /// Failures come back as the exception text in place of a terminal reply, so callers can't
        /// tell them apart by return type.
        /// </summary>
        public string anulacion()
        {
            try
            {
                return crediCard.anulacion_("P", "P", "P");
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Credit summary; on error the exception message is returned as the result.
        /// </summary>
        public string resumenCredito()
        {
            try
            {
                return crediCard.emiterescr_();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Debit summary, with the same error-as-text handling.
        /// </summary>
        public string resumenDebito()
        {
            try
            {
                return crediCard.emiteresdb_();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Amex summary, with the same error-as-text handling.
        /// </summary>
        public string resumenCreditoAmex()
        {
            try
            {
                return crediCard.emiteresam_();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Reprints a copy through the terminal; errors are returned as text.
        /// </summary>
        public string emiteCopia()
        {
            try
            {
                return crediCard.emitecopia_();

            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// General close; cierreCredito, cierreDebito and cierreAmex below call the per-card-type
        /// close routines.
        /// </summary>
        public string cierre()
        {
            try
            {
                return crediCard.cierre_();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        public string cierreCredito()
        {
            try
            {
                return crediCard.cierrec_();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        public string cierreDebito()
        {
            try
            {
                return crediCard.cierred_();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        public string cierreAmex()
        {
            try
            {
                return crediCard.cierrea_();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Queries the last transaction; errors are returned as text.
        /// </summary>
        public string ultimaTransaccion()
        {
            try
            {
                return crediCard.ultima_();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Appends four coded rows, then six rows with blank fields; each call adds all ten again,
        /// so it runs only once, from the constructor.
        /// </summary>
        private void llenarTabla(ref List<tablaResultados> listTablaResultado)
        {
            listTablaResultado.Add(new tablaResultados("00", "APROBADA", "El pago fue aprobado por el banco."));
            listTablaResultado.Add(new tablaResultados("01", "LLAMAR AL BANCO EMISOR", "No se acepta el pago. El cliente debe llamar al banco para resolver la situación. Utilice otra forma de pago."));
            listTablaResultado.Add(new tablaResultados("02", "LLAMAR AL BANCO EMISOR", "No se acepta el pago. El cliente debe llamar al banco para resolver la situación. Utilice otra forma de pago."));
            listTablaResultado.Add(new tablaResultados("03", "COMERCIO INVALIDO", "Hay un problema de configuración de terminal bancario. Comuníquese con y notifique la falla."));
            listTablaResultado.Add(new tablaResultados("", "", ""));
            listTablaResultado.Add(new tablaResultados("", "", ""));
            listTablaResultado.Add(new tablaResultados("", "", ""));
            listTablaResultado.Add(new tablaResultados("", "", ""));
            listTablaResultado.Add(new tablaResultados("", "", ""));
            listTablaResultado.Add(new tablaResultados("", "", ""));
        }

    }
}
