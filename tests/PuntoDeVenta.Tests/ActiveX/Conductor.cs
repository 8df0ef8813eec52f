using System;
using System.Globalization;
using System.Linq;
using System.Threading;
using Imp = Impresora.Impresora;

namespace PuntoDeVenta.Tests.ActiveX
{
    /// <summary>
    /// Runs a driver of FrmImpresoraOCX in a fresh journal folder, in the culture of the printers'
    /// hosts (es-VE: decimal comma, day first), and gives the journal lines sent after its
    /// constructor.
    /// </summary>
    public static class Conductor
    {
        public static readonly CultureInfo Cultura = new CultureInfo("es-VE");

        public static Imp Nueva(string clase)
        {
            return (Imp)Activator.CreateInstance(typeof(Imp).Assembly.GetType("Impresora." + clase));
        }

        public static void Probar(string clase, Action<Imp, Func<string[]>> cuerpo)
        {
            CultureInfo anterior = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = Cultura;
            try
            {
                using (var d = new DiarioDePrueba())
                {
                    Imp imp = Nueva(clase);
                    int desde = d.Lineas.Length;
                    cuerpo(imp, () => d.Lineas.Skip(desde).ToArray());
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = anterior;
            }
        }
    }
}
