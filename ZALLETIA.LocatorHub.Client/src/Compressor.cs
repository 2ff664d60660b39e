/*
 * Compresses bytes with GZip and restores them. Compress puts the original length in front of the
 * GZip data as 4 BitConverter bytes in machine byte order. Decompress reads that prefix to size
 * its output, so both methods must use this layout.
 */
using System;
using System.Text;
using System.IO;
using System.IO.Compression;

namespace ZALLETIA.LocatorHub.Client {
    class Compressor {
        public static byte[] Compress(byte[] buffer) {
            MemoryStream re = new MemoryStream();
            // leaveOpen is true, so closing the GZip stream (which flushes its last block) leaves
            // the MemoryStream open to be read back.
            GZipStream stream = new GZipStream(re, CompressionMode.Compress, true);
            stream.Write(buffer, 0, buffer.Length);
            stream.Close();
            re.Position = 0;
            byte[] returnvalue = new byte[re.Length];
            re.Read(returnvalue, 0, returnvalue.Length);

            byte[] countedreturn = new byte[returnvalue.Length + 4];
            Buffer.BlockCopy(returnvalue, 0, countedreturn, 4, returnvalue.Length);
            Buffer.BlockCopy(BitConverter.GetBytes(buffer.Length), 0, countedreturn, 0, 4);
            return countedreturn;
        }

        public static byte[] Decompress(byte[] gzBuffer) {
            MemoryStream re = new MemoryStream();
            int length = BitConverter.ToInt32(gzBuffer, 0);
            re.Write(gzBuffer, 4, gzBuffer.Length - 4);

            byte[] buffer = new byte[length];
            re.Position = 0;
            GZipStream stream = new GZipStream(re, CompressionMode.Decompress);

            int offset = 0;
            int read;
            // Stops once the declared length is filled or the data runs out; shorter data leaves
            // zeros at the end of the buffer.
            while (offset < buffer.Length && (read = stream.Read(buffer, offset, buffer.Length - offset)) > 0) {
                offset += read;
            }
            return buffer;
        }
    }
}
