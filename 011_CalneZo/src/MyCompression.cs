using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.IO;
using System.IO.Compression;
using System.Runtime.Serialization;

namespace CalneZo
{
    /// <summary>
    /// Writes whole payloads to a file, or reads them from one, using Deflate or Gzip. Any type
    /// other than Deflate, None included, is handled as Gzip.
    /// </summary>
    public class MyCompression
    {
        [JsonConverter(typeof(StringEnumConverter))]
        public enum CompressionType
        {
            [EnumMember(Value = "None")]
            None,
            [EnumMember(Value = "Deflate")]
            Deflate,
            [EnumMember(Value = "Gzip")]
            Gzip
        }
        public static void Decompress(CompressionType type, byte[] inputzip, string outputfile)
        {
            if (type == CompressionType.Deflate)
            {
                // Copy input package into a memory stream
                MemoryStream memoryStreamInput = new MemoryStream(inputzip);

                // Deflater stream is used to perform the zip extraction
                using (DeflateStream codecStreamDeflate = new DeflateStream(memoryStreamInput, CompressionMode.Decompress))
                {
                    // Copy inflated data into an extract stream
                    byte[] buffercompressed = new byte[65535];
                    // Reads in 65535-byte blocks until Read returns 0, which marks the end of the
                    // compressed stream.
                    int rb=0;
                    // Create truncates an existing file, so none of its old tail bytes remain
                    // after the new data.
                    using (var extractStream = new FileStream(outputfile, System.IO.FileMode.Create))
                    {
                        do
                        {
                            rb = codecStreamDeflate.Read(buffercompressed, 0, 65535);
                            if (rb > 0)
                                extractStream.Write(buffercompressed, 0, rb);
                        } while (rb > 0);
                    }
                }
            }
            else
            {
                // Copy input package into a memory stream
                MemoryStream memoryStreamInput = new MemoryStream(inputzip);

                // Gzip stream is used to perform the gzip extraction
                using (GZipStream codecStreamGzip = new GZipStream(memoryStreamInput, CompressionMode.Decompress))
                {
                    // Copy gunzip data into an extract stream
                    byte[] buffercompressed = new byte[65535];
                    int rb=0;
                    using (var extractStream = new FileStream(outputfile, System.IO.FileMode.Create))
                    {
                        do
                        {
                            rb = codecStreamGzip.Read(buffercompressed, 0, 65535);
                            if (rb > 0)
                                extractStream.Write(buffercompressed, 0, rb);
                        } while (rb > 0);
                    }
                }
            }
        }

        /// <summary>
        /// Disposing the codec stream before the file stream flushes the final compressed block.
        /// Swapping that order would leave a truncated file.
        /// </summary>
        public static void Compress(CompressionType type, byte[] inputzip, string outputfile)
        {
            if (type == CompressionType.Deflate)
            {
                // Create truncates: a longer prior file keeps no trailing bytes.
                using (var fileToCompressStream = new FileStream(outputfile, System.IO.FileMode.Create))
                {
                    using (DeflateStream compressionStream = new DeflateStream(fileToCompressStream, CompressionMode.Compress, false))
                    {
                        compressionStream.Write(inputzip, 0, inputzip.Length);
                    }
                }
            }
            else
            {
                using (var fileToCompressStream = new FileStream(outputfile, System.IO.FileMode.Create))
                {
                    using (GZipStream compressionStream = new GZipStream(fileToCompressStream, CompressionMode.Compress, false))
                    {
                        compressionStream.Write(inputzip, 0, inputzip.Length);
                    }
                }
            }
        }

    }
}
