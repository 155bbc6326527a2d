using DMInterfaces.Pitchbook.Models.PrimitivesApi;

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Provide presentation's SmartComponent updated method.
    /// </summary>
    public interface IPresentationSwitchSmartComponentShim
    {
        /// <summary>
        /// Updates a SmartComponent shape from DM.
        /// </summary>
        /// <param name="shape"> the shape.</param>
        /// <param name="selectedComponent"> the shape's selected section to update.</param>
        /// <returns></returns>
        ShapeRef[] PerformSwitchSmartComponent(ShapeRef shape, string selectedComponent);
    }
}
