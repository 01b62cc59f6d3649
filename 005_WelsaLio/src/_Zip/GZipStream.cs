/*
 * Gzips byte arrays into a buffer prefixed with the original length, and reverses it. The string
 * overloads encode text (Encoding.Default unless one is given) and Base64 the result. The string
 * methods return an empty string on any exception, while the byte methods let exceptions
 * propagate.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace WelsaLio._Zip
{
    public class GZipStream
    {
        public GZipStream()
        {
        }

        public string _Compress(string value)
        {
            return _Compress(value, Encoding.Default);
        }

        public string _Compress(string value, Encoding oEncoding)
        {
            byte[] bytes = new byte[0];
            string result = string.Empty;
            try
            {
                bytes = oEncoding.GetBytes(value);
                result = Convert.ToBase64String(_Compress(bytes));
            }
            catch (Exception)
            {
                result = string.Empty;
            }

            return result;
        }

        public byte[] _Compress(byte[] vByte)
        {
            MemoryStream memoryStream = new MemoryStream();
            byte[] compressed = new byte[0];
            byte[] result = new byte[0];
            // leaveOpen is true so the memory stream stays readable after the gzip stream is
            // disposed, and disposing it flushes the final compressed block.
            using (System.IO.Compression.GZipStream gzip = new System.IO.Compression.GZipStream(memoryStream, CompressionMode.Compress, true))
            {
                gzip.Write(vByte, 0, vByte.Length);
            }

            memoryStream.Position = 0L;
            compressed = new byte[memoryStream.Length];
            memoryStream.Read(compressed, 0, compressed.Length);
            // Layout: four bytes of original length in machine byte order from BitConverter, then
            // the gzip data. Example: 100 input bytes compressing to 30 give a 34-byte result
            // whose first four bytes hold 100.
            result = new byte[compressed.Length + 4];
            Buffer.BlockCopy(compressed, 0, result, 4, compressed.Length);
            Buffer.BlockCopy(BitConverter.GetBytes(vByte.Length), 0, result, 0, 4);
            return result;
        }

        public string _Decompress(string value)
        {
            return _Decompress(value, Encoding.Default);
        }

        public string _Decompress(string value, Encoding oEncoding)
        {
            byte[] compressed = new byte[0];
            byte[] decompressed = new byte[0];
            string result = string.Empty;
            try
            {
                compressed = Convert.FromBase64String(value);
                decompressed = _Decompress(compressed);
                result = oEncoding.GetString(decompressed, 0, decompressed.Length);
            }
            catch (Exception)
            {
                // An empty string comes back both on failure and for compressed empty text, so the
                // result alone does not tell the two apart.
                result = string.Empty;
            }

            return result;
        }

        public byte[] _Decompress(byte[] vByte)
        {
            byte[] result = new byte[0];
            int length;
            using (MemoryStream memoryStream = new MemoryStream())
            {
                // The output array is sized from the prefix. Input shorter than four bytes makes
                // BitConverter throw.
                length = BitConverter.ToInt32(vByte, 0);
                memoryStream.Write(vByte, 4, vByte.Length - 4);
                result = new byte[length];
                memoryStream.Position = 0L;
                using (System.IO.Compression.GZipStream gzip = new System.IO.Compression.GZipStream(memoryStream, CompressionMode.Decompress))
                {
                    int offset = 0;
                    // Read can return fewer bytes than asked, so it loops until the array is full
                    // or the stream ends. A short stream leaves the rest as zeros.
                    while (offset < result.Length)
                    {
                        int read = gzip.Read(result, offset, result.Length - offset);
                        if (read == 0)
                        {
                            break;
                        }

                        offset += read;
                    }
                }
            }

            return result;
        }
    }
}
