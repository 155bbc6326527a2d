using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    /// <summary>
    /// Exports only the first selected slide; the options default to null.
    /// </summary>
    public interface IExportSlideAsBase64PrimitivesService
    {
        /// <summary>
        /// Exports the first selected slide in the active PowerPoint presentation as Base64.
        /// </summary>
        /// <returns>Returns a Base64-encoded buffer of the full PresentationML XML for this single slide when successful, or a general exception.</returns>
        string ExportSlideAsBase64(ExportSlideAsBase64PrimitiveOptions options = null);
    }
}
