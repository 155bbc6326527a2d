using DMInterfaces.Pitchbook;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using System.Collections.Generic;

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// The whole of the DMPresLinkPPT (Pitchbook PowerPoint Insert &amp; Link) library as the PowerPoint
    /// primitives call it: inserting slides, refreshing links, switching smart components, the links' files,
    /// and the selected shapes and Excel's availability.
    /// </summary>
    public interface IDMPowerPointShim : IDMInsertPowerPointSlidesShim, IPresentationRefreshShapeLinksShim,
        IPresentationSwitchSmartComponentShim, IPresLinkFileContentsShim
    {
        /// <summary>
        /// The shapes selected in the active presentation, as the library sees them.
        /// </summary>
        IEnumerable<IPowerPointShapeInfo> GetSelectedShapes();

        /// <summary>
        /// Whether Excel is running and free to take the links' work.
        /// </summary>
        ExcelProcessState GetExcelAvailability();
    }
}
