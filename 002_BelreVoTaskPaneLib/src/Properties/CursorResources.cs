/*
 * Reads the embedded cursor files into new byte arrays on every property access, with nothing
 * cached.
 */
using System.IO;

namespace BelreVo.TaskPane.Lib.Properties
{
    /// <summary>
    /// The sidebar's cursors (cursor files embedded beside this class).
    /// </summary>
    internal static class CursorResources
    {
        internal static byte[] HandCursor => Read("HandCursor.cur");

        internal static byte[] FoldedHandCursor => Read("FoldedHandCursor.cur");

        private static byte[] Read(string name)
        {
            // The resource name is the class's namespace plus the file name, e.g.
            // BelreVo.TaskPane.Lib.Properties.HandCursor.cur.
            using (var stream = typeof(CursorResources).Assembly.GetManifestResourceStream(typeof(CursorResources).Namespace + "." + name))
            using (var bytes = new MemoryStream())
            {
                stream.CopyTo(bytes);
                return bytes.ToArray();
            }
        }
    }
}
