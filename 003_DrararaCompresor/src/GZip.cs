/*
 * Compresses a byte array to gzip data in memory and decompresses it back. Compression returns a
 * new array, while decompression fills a buffer the caller supplies, which must already be sized
 * to the expected output.
 */
using System.IO.Compression;
using System.IO;

namespace Drarara.Compresor
{
    public class GZip
    {

        public static void IniciarCompresion(byte[] SinComprimir, out byte[] Comprimidos)
        {
            using (var compressedStream = new MemoryStream())
            using (var zipStream = new GZipStream(compressedStream, CompressionMode.Compress))
            {
                zipStream.Write(SinComprimir, 0, SinComprimir.Length);
                // Closing before ToArray writes the final gzip block and footer, so the output is
                // complete.
                zipStream.Close();

                Comprimidos = compressedStream.ToArray();
            }
        }

        public static void IniciarDesCompresion(byte[] Comprimidos, ref byte[] DesComprimidos)
        {
            using (var compressedStream = new MemoryStream(Comprimidos))
            using (var zipStream = new GZipStream(compressedStream, CompressionMode.Decompress))
            {
                int total = 0;
                int leidos;
                // Read can return fewer bytes than requested, so this loops until the buffer is
                // full or the data ends. Any data beyond the buffer's length is never read.
                while (total < DesComprimidos.Length &&
                       (leidos = zipStream.Read(DesComprimidos, total, DesComprimidos.Length - total)) > 0)
                {
                    total += leidos;
                }
                zipStream.Close();
            }
        }
    }


}
