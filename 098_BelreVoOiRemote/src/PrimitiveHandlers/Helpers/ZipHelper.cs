using System.IO;
using System.IO.Compression;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    /// <summary>
    /// Builds zip archives in memory.
    /// </summary>
    internal static class ZipHelper
    {
        /// <summary>
        /// Creates a zip archive containing a single entry with the given content.
        /// </summary>
        public static byte[] BuildSingleFileZip(byte[] bytes, string fileName)
        {
            using (var memoryStream = new MemoryStream())
            {
                // leaveOpen is true so the stream can still be read after the archive is disposed.
                using (var archive = new ZipArchive(memoryStream, ZipArchiveMode.Create, true))
                {
                    using (var entryStream = archive.CreateEntry(fileName, CompressionLevel.Fastest).Open())
                    {
                        entryStream.Write(bytes, 0, bytes.Length);
                    }
                }

                // This runs after the archive is disposed because the zip central directory is
                // only written on dispose. Reading earlier would give an incomplete archive.
                return memoryStream.ToArray();
            }
        }
    }
}
