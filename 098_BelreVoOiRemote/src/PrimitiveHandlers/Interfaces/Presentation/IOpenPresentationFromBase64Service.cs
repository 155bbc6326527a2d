using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    /// <summary>
    /// The returned id names the opened presentation. Later presentation primitives take it to
    /// target that file and not the active one.
    /// </summary>
    public interface IOpenPresentationFromBase64Service
    {
        /// <summary>
        /// Converts the Base64 argument into an actual PowerPoint presentation, opens it, and returns the result
        /// as an id referring to the opened file which can be used for further PowerPoint operations.
        /// </summary>
        /// <param name="pptxPresentationBase64">PowerPoint presentation encoded in Base64.</param>
        /// <returns>PrimitivesResult for OpenedPresentationResult, with id the name of the opened presentation; or a PrimitivesResult in error.</returns>
        OpenPresentationFromBase64Result OpenPresentationFromBase64(string pptxPresentationBase64);
    }
}
