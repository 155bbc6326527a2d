// Interop assembly of the program's application exporters, written from its callers: 037's
// ExcelExporter (ProgId BelreVo.ExcelExporter) and OutlookExporter (BelreVo.OutlookExporter)
// implement it, and whatever exports content into an Office application creates them by ProgId.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.ApplicationExporter
{
    /// <summary>
    /// Exports content into an Office application. exportMode is a name of
    /// BelreVo.Utilities.Atlas.Exporting.Mode, textFormat one of Exporting.TextFormat; a failure comes
    /// as an ApplicationExporterException.
    /// </summary>
    [ComVisible(true), Guid("5C2A8F31-7E4D-4B96-A1D3-9F0E62B7C845"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IApplicationExporter
    {
        /// <summary>
        /// Exports an image given as base 64; the last argument is the file name (Excel) or the
        /// mail's subject (Outlook).
        /// </summary>
        [DispId(1)]
        void ExportImage(string base64Image, string exportMode, string filename = "");

        /// <summary>
        /// Embeds the file at the path.
        /// </summary>
        [DispId(2)]
        void EmbedFile(string filePath, string exportMode, string emailTitle);

        /// <summary>
        /// Embeds a file given as its base 64 content and extension.
        /// </summary>
        [DispId(3)]
        void EmbedFileFromStream(string fileContent, string fileExtension, string exportMode, string emailTitle);

        /// <summary>
        /// Exports text in the given format.
        /// </summary>
        [DispId(4)]
        void ExportText(string text, string exportMode, string textFormat, string fileName);
    }
}
