/*
 * A command-line driver: the first argument picks a verb, and the remaining arguments go to that
 * verb's handler, which calls the library classes and prints each result. Main records the journal
 * file's length before dispatching. After a normal run it prints only the journal text added since
 * then. Each device call goes through Paso, so a failing step is reported and the steps after it
 * still run. Exit code 1 means a missing or unknown verb, or an argument error that escaped a
 * handler; in that case the journal is not shown.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Drarara.Base.DefinicionError;
using Drarara.Base.Logger;
using Drarara.Compresor;

namespace Ejemplo
{
    /// <summary>
    /// The host's part only: builds the real classes, calls them and prints each result, then the
    /// lines that the device stand-ins wrote to their journal.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Numbers on the command line parse the same way under any host culture, so "10.50" is
        /// always ten and a half. The same culture formats the printed total.
        /// </summary>
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("uso: Ejemplo impresora <Clase> <trabajo> [argumentos] | vpos <operacion> [monto] [factura] | gzip <texto> | log <mensaje> | licencia <codigo> <sistema>");
                return 1;
            }
            // The file length is taken before any device call, so MostrarDiario shows only the
            // lines added by this run. It is 0 when the file does not exist yet.
            long inicioDiario = LargoDiario();
            try
            {
                switch (args[0])
                {
                    case "impresora": Impresora(args.Skip(1).ToArray()); break;
                    case "vpos": Vpos(args.Skip(1).ToArray()); break;
                    case "gzip": Gzip(string.Join(" ", args.Skip(1))); break;
                    case "log": Log(string.Join(" ", args.Skip(1))); break;
                    // A missing code makes args[1] throw IndexOutOfRangeException, which the
                    // filter below catches. The system name defaults to "PVTA" when the third
                    // argument is absent.
                    case "licencia": Licencia(args[1], args.Length > 2 ? args[2] : "PVTA"); break;
                    default: Console.WriteLine("verbo desconocido: " + args[0]); return 1;
                }
            }
            catch (Exception ex) when (ex is IndexOutOfRangeException || ex is FormatException || ex is ArgumentException)
            {
                // Only these three exception types are turned into a usage message; any other
                // exception propagates out of Main. Argument errors land here from resto[0],
                // decimal.Parse and Enum.Parse.
                Console.WriteLine("argumentos incompletos o mal escritos: " + ex.Message);
                return 1;
            }
            MostrarDiario(inicioDiario);
            return 0;
        }

        private static void Gzip(string texto)
        {
            byte[] original = Encoding.UTF8.GetBytes(texto);
            byte[] comprimido;
            GZip.IniciarCompresion(original, out comprimido);
            Console.WriteLine("comprimido: " + comprimido.Length + " bytes (original " + original.Length + ")");
            // The buffer is sized to the original's UTF-8 byte count, for example 5 for "hello",
            // while "ñ" alone takes 2 bytes. It is passed by ref, so the method may fill it or
            // replace it.
            byte[] vuelta = new byte[original.Length];
            GZip.IniciarDesCompresion(comprimido, ref vuelta);
            Console.WriteLine("descomprimido: " + Encoding.UTF8.GetString(vuelta));
        }

        private static void Log(string mensaje)
        {
            Mensaje.Guardar(new Exception(mensaje), EventLogEntryType.Error, Capa.UIPC);
            Console.WriteLine("logger activo: " + Configuracion.Logger + ", destino de errores: " + Configuracion.EtipoLogError);
            Console.WriteLine("archivo: " + Configuracion.UbicacionLogTxt + "ArchivoLog.txt");
        }

        private static void Licencia(string codigo, string sistema)
        {
            string mensaje;
            // Enum.Parse is case-sensitive here, and an unknown system name throws
            // ArgumentException, which reaches Main's filter.
            var tipoSistema = (ValidarLicencias.pTipoSitema)Enum.Parse(typeof(ValidarLicencias.pTipoSitema), sistema);
            bool error = ValidarLicencias.ValidarLicencia(codigo, out mensaje, tipoSistema);
            // The returned flag is read as "rejected": true prints mensaje, false prints the
            // licence type of the code.
            Console.WriteLine(error ? "licencia rechazada: " + mensaje : "licencia aceptada: " + ValidarLicencias.getTipoLicencia(codigo));
        }

        private static void Vpos(string[] a)
        {
            var vpos = new VposDrarara.VposDrarara();
            string operacion = a.Length > 0 ? a[0] : "";
            // Wraps a sale method. It parses the amount from a[1] and passes the optional invoice
            // (empty by default), so "vpos debito 12.50 F001" calls procesoVentaDebito(12.50m,
            // "F001"). A missing or unparseable amount returns the usage text without calling the
            // device.
            Func<Func<decimal, string, string>, string> venta = f =>
            {
                decimal monto;
                if (a.Length < 2 || !decimal.TryParse(a[1], NumberStyles.Number, Inv, out monto))
                    return "falta el monto: vpos " + operacion + " <monto> <factura>";
                return f(monto, a.Length > 2 ? a[2] : "");
            };
            // Only the four sale entries take arguments; the others are parameterless method
            // groups of the same VposDrarara instance.
            var operaciones = new Dictionary<string, Func<string>>
            {
                { "venta", () => venta(vpos.procesoVenta) },
                { "debito", () => venta(vpos.procesoVentaDebito) },
                { "credito", () => venta(vpos.procesoVentaCredito) },
                { "amex", () => venta(vpos.procesoVentaCreditoAmex) },
                { "anulacion", vpos.anulacion },
                { "resumen-credito", vpos.resumenCredito },
                { "resumen-debito", vpos.resumenDebito },
                { "resumen-amex", vpos.resumenCreditoAmex },
                { "cierre", vpos.cierre },
                { "cierre-credito", vpos.cierreCredito },
                { "cierre-debito", vpos.cierreDebito },
                { "cierre-amex", vpos.cierreAmex },
                { "copia", vpos.emiteCopia },
                { "ultima", vpos.ultimaTransaccion },
            };
            Func<string> llamada;
            // An unknown or empty operation lists the valid names and makes no device call.
            if (!operaciones.TryGetValue(operacion, out llamada))
                Console.WriteLine("operaciones: " + string.Join(", ", operaciones.Keys));
            else
                Paso("vpos " + operacion, () => llamada());
        }

        private static void Impresora(string[] a)
        {
            if (a.Length < 2)
            {
                Console.WriteLine("uso: impresora <Clase> <trabajo> [argumentos] [puerto]");
                return;
            }
            // The search covers the assembly that declares the base class. It takes the first
            // concrete subclass whose simple name matches exactly, case-sensitive.
            Type tipo = typeof(global::Impresora.Impresora).Assembly.GetTypes()
                .FirstOrDefault(t => t.Name == a[0] && typeof(global::Impresora.Impresora).IsAssignableFrom(t) && !t.IsAbstract);
            if (tipo == null)
            {
                Console.WriteLine("no hay un modelo " + a[0] + " en Impresora");
                return;
            }
            string trabajo = a[1];
            string[] resto = a.Skip(2).ToArray();
            string puerto = null;
            // A trailing argument starting with COM (any case) is the port and is removed from the
            // job's arguments. With "factura Ana J-1 pan:1:2:16 COM3", puerto is COM3 and resto
            // keeps three items.
            if (resto.Length > 0 && resto[resto.Length - 1].StartsWith("COM", StringComparison.OrdinalIgnoreCase))
            {
                puerto = resto[resto.Length - 1];
                resto = resto.Take(resto.Length - 1).ToArray();
            }
            // The job's arguments are read before the model is created, so that a missing or badly
            // written one stops the run before anything reaches the printer.
            string cliente = null, rif = null, afectada = null, numero = null;
            Renglon[] renglones = null;
            switch (trabajo)
            {
                case "factura": cliente = resto[0]; rif = resto[1]; renglones = resto.Skip(2).Select(Renglon.Leer).ToArray(); break;
                case "devolucion": afectada = resto[0]; cliente = resto[1]; rif = resto[2]; renglones = resto.Skip(3).Select(Renglon.Leer).ToArray(); break;
                case "reimprimir": numero = resto[0]; break;
            }
            global::Impresora.Impresora imp = null;
            // Paso catches construction errors, so imp stays null only when creation itself threw.
            // The port is passed only if the type has a single-string constructor; otherwise the
            // parameterless one is used and the port is dropped.
            Paso("new " + tipo.Name, () =>
            {
                imp = (global::Impresora.Impresora)(puerto != null && tipo.GetConstructor(new[] { typeof(string) }) != null
                    ? Activator.CreateInstance(tipo, puerto) : Activator.CreateInstance(tipo));
                imp.cargarConfiguracionImpresora();
                return tipo.FullName;
            });
            if (imp == null)
                return;
            // An empty dictionary is passed as the auxiliary argument of every line call.
            var sinAux = new Dictionary<string, string>();
            switch (trabajo)
            {
                case "factura":
                    // The Dominican models take the header with the fiscal receipt number (NCF).
                    if (tipo.Name.EndsWith("Dom"))
                        Paso("EncabezadoFactura (NCF)", () => imp.EncabezadoFactura(cliente, rif, "", "", "1", "1", "", ""));
                    else
                        Paso("EncabezadoFactura", () => imp.EncabezadoFactura(cliente, rif, "", "", "1"));
                    decimal total = 0;
                    foreach (Renglon r in renglones)
                    {
                        // The expected total includes each line's tax. For 2 × 10.00 at 16%: 20.00
                        // × 1.16 = 23.20.
                        total += r.Cantidad * r.Precio * (1 + r.Tasa / 100m);
                        Paso("RenglonesFactura " + r.Descripcion, () => imp.RenglonesFactura(r.TasaTexto, r.Cantidad, r.Precio, r.Descripcion, "", 0, 0, sinAux));
                    }
                    // Math.Round on decimal rounds half to even by default, so a sum of 0.125
                    // becomes 0.12.
                    total = Math.Round(total, 2);
                    Paso("CierreFacturaParcial", () => imp.CierreFacturaParcial(0, 0, 0, 0));
                    // The whole rounded total is paid under the key "02", and the line count goes
                    // as text.
                    Paso("CierreFacturaFinal efectivo " + total.ToString(Inv), () => imp.CierreFacturaFinal(1, "", "", "", "", "1", "1", "", "", renglones.Length + "", "0", total,
                        new Dictionary<string, decimal> { { "02", total } }));
                    break;
                case "devolucion":
                    // The date uses the es-VE culture's 12-hour clock and its AM/PM designator.
                    string fecha = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", new CultureInfo("es-VE"));
                    if (tipo.Name.EndsWith("Dom"))
                        Paso("EncabezadoDevolucion (NCF)", () => imp.EncabezadoDevolucion(cliente, rif, "", "", afectada, fecha, "", "1", "", "", "", "", afectada));
                    else
                        Paso("EncabezadoDevolucion", () => imp.EncabezadoDevolucion(cliente, rif, "", "", afectada, fecha, "", "1"));
                    foreach (Renglon r in renglones)
                        Paso("RenglonesDevolucion " + r.Descripcion, () => imp.RenglonesDevolucion(r.TasaTexto, r.Cantidad, r.Precio, r.Descripcion, "", 0, sinAux));
                    Paso("CierreDevolucionParcial", () => imp.CierreDevolucionParcial(0, 0, 0, 0));
                    Paso("CierreDevolucion", () => imp.CierreDevolucion(1, "", "", "", "", afectada, "1", "", "", renglones.Length + "", "0"));
                    break;
                case "x": Paso("ReporteX", () => imp.ReporteX()); break;
                case "z": Paso("ReporteZ", () => imp.ReporteZ()); break;
                case "nofiscal":
                    Paso("AbreDocumentoNOFiscal", () => imp.AbreDocumentoNOFiscal());
                    // Every remaining argument, with the port already removed, becomes one line of
                    // the non-fiscal document.
                    foreach (string linea in resto)
                        Paso("RenglonDocumentoNOFiscal", () => imp.RenglonDocumentoNOFiscal(linea));
                    Paso("CierreDocumentoNOFiscal", () => imp.CierreDocumentoNOFiscal(""));
                    break;
                case "anular": Paso("AnularFactura", () => imp.AnularFactura()); break;
                case "gaveta": Paso("AbrirGaveta", () => imp.AbrirGaveta()); break;
                case "consultas":
                    Paso("ProbarConexion", () => imp.ProbarConexion());
                    Paso("SerialImpre", () => imp.SerialImpre());
                    Paso("UltimaFactura", () => imp.UltimaFactura());
                    Paso("UltimaNC", () => imp.UltimaNC());
                    Paso("UltimoZ", () => imp.UltimoZ());
                    break;
                case "reimprimir":
                    // The same number is sent to both reprint calls, and each is reported on its
                    // own.
                    Paso("ReimprimirFactura", () => imp.ReimprimirFactura(numero));
                    Paso("ReimprimirNotaDeCredito", () => imp.ReimprimirNotaDeCredito(numero));
                    break;
                default:
                    // An unknown job is only detected here, after the model has already been
                    // created and configured.
                    Console.WriteLine("trabajos: factura, devolucion, x, z, nofiscal, anular, gaveta, consultas, reimprimir");
                    break;
            }
        }

        /// <summary>
        /// A line "descripcion:cantidad:precio:tasa[:marca]", tasa being the percentage; the optional
        /// marca (the printer's rate mark, such as ! " #) goes to the model in its place.
        /// </summary>
        private class Renglon
        {
            public string Descripcion, TasaTexto;
            public decimal Cantidad, Precio, Tasa;

            /// <summary>
            /// Parts are split on ':', so a description cannot contain one. Fewer than four parts
            /// throws IndexOutOfRangeException, and a non-number throws FormatException, both
            /// caught in Main. "Pan:2:10.50:16" gives Tasa 16 and TasaTexto "16", while
            /// "Pan:2:10.50:16:!" keeps Tasa 16 but sends "!".
            /// </summary>
            public static Renglon Leer(string texto)
            {
                string[] p = texto.Split(':');
                return new Renglon
                {
                    Descripcion = p[0],
                    Cantidad = decimal.Parse(p[1], Inv),
                    Precio = decimal.Parse(p[2], Inv),
                    TasaTexto = p.Length > 4 ? p[4] : p[3],
                    Tasa = decimal.Parse(p[3], Inv),
                };
            }
        }

        /// <summary>Calls one step and prints its result, or why it failed.</summary>
        private static void Paso(string nombre, Func<object> llamada)
        {
            try
            {
                object resultado = llamada();
                // String arrays print joined with " | "; any other result prints through
                // concatenation, where null shows as nothing.
                Console.WriteLine(nombre + ": " + (resultado is string[] ? string.Join(" | ", (string[])resultado) : resultado));
            }
            catch (Exception ex) when (ex is NotImplementedException || ex is NotSupportedException)
            {
                // These two exception types are taken to mean the model lacks the step.
                Console.WriteLine(nombre + ": no soportado por este modelo");
            }
            catch (System.Reflection.TargetInvocationException ex) when (ex.InnerException != null)
            {
                // Activator wraps constructor exceptions. Rethrowing the inner exception through
                // Paso classifies it by the same rules, so a NotSupportedException from a
                // constructor still prints "no soportado".
                Paso(nombre, () => { throw ex.InnerException; });
            }
            catch (Exception ex)
            {
                Console.WriteLine(nombre + ": error " + ex.GetType().Name + ": " + ex.Message);
            }
        }

        /// <summary>
        /// The journal path comes from DIARIO_DISPOSITIVO, or dispositivo.log when that variable is
        /// unset or empty.
        /// </summary>
        private static long LargoDiario()
        {
            string ruta = Stubs.Dispositivo.RutaDiario;
            return File.Exists(ruta) ? new FileInfo(ruta).Length : 0;
        }

        private static void MostrarDiario(long inicio)
        {
            string ruta = Stubs.Dispositivo.RutaDiario;
            // Nothing is printed when the file is missing or did not grow during this run.
            if (!File.Exists(ruta) || new FileInfo(ruta).Length <= inicio)
                return;
            Console.WriteLine("-- diario del dispositivo (" + ruta + ") --");
            using (var f = new FileStream(ruta, FileMode.Open, FileAccess.Read))
            {
                // The saved length is a byte offset, so seeking to it starts reading exactly at
                // this run's first appended line.
                f.Seek(inicio, SeekOrigin.Begin);
                Console.Write(new StreamReader(f).ReadToEnd());
            }
        }
    }
}
