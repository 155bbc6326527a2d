using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.Shims.Services;

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Provide presentation's add picture from base 64 method.
    /// </summary>
    public interface IPresentationAddPictureFromBase64
    {
        /// <summary>
        /// Adds a picture shape from a base 64 string.
        /// </summary>
        /// <param name="imageBase64"> The picture in base 64.</param>
        /// <param name="options"> The options for adding the actual picture.</param>
        /// <returns></returns>
        PowerPointShapeModel AddPicture(string imageBase64, PresentationAddPictureOptions options);
    }
}
