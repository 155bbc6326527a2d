using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    /// <summary>
    /// Whole-presentation export. A null options value means the defaults; errors are reported per
    /// slide by id and index.
    /// </summary>
    public interface IExportPresentationAsBase64PrimitivesService
    {
        /// <summary>
        /// Exports the full active PowerPoint presentation as Base64.
        /// </summary>
        /// <returns>PrimitivesResult of a Base64-encoded buffer of the full PresentationML XML when successful, or a general exception.</returns>
        PrimitivesResult<string, SlideIdWithIndex> ExportPresentationAsBase64(
            ExportPresentationAsBase64PrimitiveOptions options = null);
    }
}
