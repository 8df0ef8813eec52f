/*
 * Round-trips text through the GZip helper: compression yields a stream that starts with the gzip
 * magic bytes, and decompression restores the input.
 */
using System.Linq;
using System.Text;
using Drarara.Compresor;
using Xunit;

namespace PuntoDeVenta.Tests.Base
{
    public class CompresorTests
    {
        private static readonly byte[] Original = Encoding.UTF8.GetBytes("hola hola hola hola hola hola");

        [Fact]
        public void ComprimeYDescomprimeElMismoTexto()
        {
            byte[] comprimidos;
            GZip.IniciarCompresion(Original, out comprimidos);
            Assert.Equal(new byte[] { 0x1f, 0x8b }, comprimidos.Take(2));
            byte[] vuelta = new byte[Original.Length];
            GZip.IniciarDesCompresion(comprimidos, ref vuelta);
            Assert.Equal(Original, vuelta);
        }

        [Fact]
        public void ElBufferDelLlamadorFijaCuantoSeDescomprime()
        {
            byte[] comprimidos;
            GZip.IniciarCompresion(Original, out comprimidos);
            // Decompression writes into the passed buffer only up to its length. A 4-byte buffer
            // gets the first 4 bytes, and a buffer 5 bytes longer keeps its 5 trailing zeros.
            byte[] corto = new byte[4];
            GZip.IniciarDesCompresion(comprimidos, ref corto);
            Assert.Equal(Original.Take(4), corto);
            byte[] largo = new byte[Original.Length + 5];
            GZip.IniciarDesCompresion(comprimidos, ref largo);
            Assert.Equal(Original.Concat(new byte[5]), largo);
        }
    }
}
