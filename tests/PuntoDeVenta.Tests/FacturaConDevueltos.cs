using System.Collections.Generic;
using Xunit;

namespace PuntoDeVenta.Tests
{
    /// <summary>
    /// The host's invoice with lines taken back inside it (DevuelveRenglon): 2.5 x 3.00 at 16% and
    /// 2 x 4.00 at 8%, then 1.5 and 1 of them returned, and the close paid 7.80.
    /// </summary>
    internal static class FacturaConDevueltos
    {
        /// <summary>Runs it, each step answering true, and gives what the final close answers.</summary>
        public static int Correr(global::Impresora.Impresora imp, string caja)
        {
            var sinAux = new Dictionary<string, string>();
            Assert.True(imp.EncabezadoFactura("Ana Perez", "V123456789", "", "", caja));
            Assert.True(imp.RenglonesFactura("16", 2.5m, 3.00m, "Jugo", "", 0, 0, sinAux));
            Assert.True(imp.RenglonesFactura("8", 2, 4.00m, "Galleta", "", 0, 0, sinAux));
            Assert.True(imp.DevuelveRenglon("16", 1.5m, 3.00m, "Jugo", "", 0));
            Assert.True(imp.DevuelveRenglon("8", 1, 4.00m, "Galleta", "", 0));
            Assert.True(imp.CierreFacturaParcial(0, 0, 0, 0));
            return imp.CierreFacturaFinal(1, "", "", "", "", caja, "1", "", "", "2", "0", 7.80m, new Dictionary<string, decimal> { { "02", 7.80m } });
        }
    }
}
