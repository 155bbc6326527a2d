using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    /// <summary>
    /// Slide images come back in a read-only list. Per-slide errors are carried in the result,
    /// keyed by slide id with index. Without options the active window is used, and the method
    /// fails when nothing is open.
    /// </summary>
    public interface IGetSlideImagesAsBase64PrimitivesService
    {
        /// <summary>
        /// Returns a list of image object objects containing Base64-encoded buffers and associated metadata parsed from the given PresentationML included in the primitive's options.
        /// If no options are provided the PowerPoint's active window is the basis for the operation.
        /// If no presentation is opened, but options are provided, then it will open the presentation using the PresentationML content in the options argument.
        /// If no options are provided, and there is no opened presentation it will throw an exception notifying the suer that there is no active slide.
        /// </summary>
        /// <param name="options">The options to retrieve slides as images. <see cref="GetSlideImagesAsBase64PrimitiveOptions"/>/></param>
        /// <returns>A primitive result containing list of objects with relevant metadata representing slides each with a Base64-encoded string buffer for an image of the slide.</returns>
        PrimitivesResult<IReadOnlyList<GetSlideImageAsBase64Result>, SlideIdWithIndex> GetSlideImagesAsBase64(
            GetSlideImagesAsBase64PrimitiveOptions options = null);
    }
}
