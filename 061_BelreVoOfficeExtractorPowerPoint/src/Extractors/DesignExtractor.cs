/*
 * Builds a schema Design from a PowerPoint interop design by reading its name and passing its
 * slide master, with the optional filter options, to MasterExtractor.Extract.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    static class DesignExtractor
    {
        public static Design Extract(
            Microsoft.Office.Interop.PowerPoint.Design interopDesign,
            DesignsFilterOptions options = null)
        {
            return new Design
            {
                Name = ComSafeAccessor.TryGet(() => interopDesign.Name),
                SlideMaster = MasterExtractor.Extract(
                    ComSafeAccessor.TryGet(() => interopDesign.SlideMaster),
                    options),
            };
        }
    }
}
