using DMInterfaces.Pitchbook.Models.PrimitivesApi;

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Interface for refreshing link items.
    /// </summary>
    public interface IPresentationRefreshShapeLinksShim
    {
        /// <summary>
        /// Used to refresh the charts. Extensively used by Pitchbook.
        /// </summary>
        /// <param name="shapes">An array of shapes to process.</param>
        /// <param name="options">Option flags for controlling refresh behavior.</param>
        /// <returns></returns>
        RefreshShapeLinksResult UpdateLinkItemsForOIRemote(ShapeRef[] shapes, RefreshShapeLinksOptions options);
    }
}
