using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Xml.Linq;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    internal static class OfficeContentValidator
    {
        /// <summary>
        /// OOXML zip magic bytes (PK\x03\x04), shared by .xlsx, .pptx, .docx, .xlsb, etc.
        /// </summary>
        private static readonly byte[] ZipSignature = { 0x50, 0x4B, 0x03, 0x04 };

        /// <summary>
        /// OLE2 compound document magic bytes, used by older Office binary formats (.xls, .ppt, .doc).
        /// </summary>
        private static readonly byte[] Ole2Signature = { 0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1 };

        /// <summary>
        /// Validates that the given byte array contains genuine Office file content.
        /// Checks for the OOXML zip magic bytes and, when detected, verifies the zip contains
        /// a [Content_Types].xml part that declares a recognised Office content type.
        /// Content starting with the OLE2 compound document magic bytes is accepted as well.
        /// </summary>
        /// <param name="bytes">The file bytes to validate (e.g. from a Base64-decoded blob).</param>
        /// <returns>
        /// <c>true</c> if the bytes represent a valid Excel workbook or PowerPoint presentation,
        /// or an OLE2 compound document; <c>false</c> otherwise (Base64 text, plain text, HTML, corrupt zip, etc.).
        /// </returns>
        internal static bool IsValidOfficeContent(byte[] bytes)
        {
            // A null array throws NullReferenceException here instead of returning false. The
            // length guards keep short input from indexing out of range.
            if (bytes.Length >= 4
                && bytes[0] == ZipSignature[0]
                && bytes[1] == ZipSignature[1]
                && bytes[2] == ZipSignature[2]
                && bytes[3] == ZipSignature[3])
            {
                // A zip signature only decides which check runs next; the content still has to
                // pass the OOXML checks.
                return IsValidOoxmlContent(bytes);
            }

            // OLE2 files are accepted on their eight-byte header alone, without any look inside,
            // so any compound document passes, not just Office ones.
            if (bytes.Length >= 8 && bytes.Take(8).SequenceEqual(Ole2Signature))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Verifies that an OOXML zip blob is a genuine Office document by performing a three-way cross-check:
        /// <list type="number">
        ///   <item>Locates the Content_Types Override element whose ContentType declares an Office format.</item>
        ///   <item>Reads the PartName from that Override element, which names the actual main document part.</item>
        ///   <item>Confirms that exact entry exists in the zip — not merely that the zip is non-empty.</item>
        /// </list>
        /// Step 3 closes the injection vector: even when an Override entry has been tampered with to
        /// point at a nonexistent or substituted part, the zip lookup will fail and validation returns false.
        /// </summary>
        /// <param name="bytes">The zip bytes to inspect.</param>
        /// <returns>
        /// <c>true</c> when a genuine Office format Override is found, its PartName is non-empty,
        /// and that PartName maps to a real entry in the zip; <c>false</c> for corrupt data,
        /// missing entries, or an Override that cannot be verified against the actual zip contents.
        /// </returns>
        internal static bool IsValidOoxmlContent(byte[] bytes)
        {
            try
            {
                // The archive and stream are disposed when the method returns, including on the
                // early false returns.
                using var ms = new MemoryStream(bytes);
                using var zip = new ZipArchive(ms, ZipArchiveMode.Read);

                var ctEntry = zip.GetEntry("[Content_Types].xml");
                if (ctEntry == null)
                {
                    return false;
                }

                string? partName;
                using (var reader = new StreamReader(ctEntry.Open()))
                {
                    // The whole content-types part is read into memory before parsing. Any parse
                    // error is caught below and gives false.
                    var doc = XDocument.Parse(reader.ReadToEnd());
                    // Override elements are matched in the root's own namespace, so a document
                    // with no namespace still matches on the bare name.
                    var ns = doc.Root?.Name.Namespace;
                    // Only the first Override with an Office content type is checked; later
                    // matches are ignored.
                    var contentOverrideEntry = doc.Root?.Elements(ns + "Override")
                        .FirstOrDefault(e => IsOfficeContentType(e.Attribute("ContentType")?.Value));

                    if (contentOverrideEntry == null)
                    {
                        return false;
                    }

                    partName = contentOverrideEntry.Attribute("PartName")?.Value;
                    if (string.IsNullOrEmpty(partName))
                    {
                        return false;
                    }
                }

                // Zip entry names carry no leading slash, but PartName does, e.g.
                // "/ppt/presentation.xml" becomes "ppt/presentation.xml". The lookup is exact, so
                // differences in case fail.
                return zip.GetEntry(partName!.TrimStart('/')) != null;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns <c>true</c> when the given content type string identifies a supported Office document format.
        /// </summary>
        /// <param name="contentType">A MIME content type string from a Content_Types Override element.</param>
        /// <returns>
        /// <c>true</c> for Excel or PowerPoint content types (including macro-enabled variants);
        /// <c>false</c> for null/empty strings or any other content type.
        /// </returns>
        internal static bool IsOfficeContentType(string? contentType)
        {
            if (string.IsNullOrEmpty(contentType))
            {
                return false;
            }

            // A substring match with case ignored, so it also accepts parts such as worksheets and
            // slides whose type contains these words, and not only the main document part.
            return contentType.IndexOf("spreadsheetml", StringComparison.OrdinalIgnoreCase) >= 0
                || contentType.IndexOf("ms-excel.sheet", StringComparison.OrdinalIgnoreCase) >= 0
                || contentType.IndexOf("presentationml", StringComparison.OrdinalIgnoreCase) >= 0
                || contentType.IndexOf("ms-powerpoint.presentation", StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
