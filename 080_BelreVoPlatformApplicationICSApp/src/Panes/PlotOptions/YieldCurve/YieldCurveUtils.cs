/*
 * Builds once, in the static constructor, the list of context-relative dates a yield curve may
 * use: the FQL-compatible defaults minus a fixed excluded set.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using static BelreVo.Platform.Application.ICS.General.ContextRelativeDateEnum;
namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public static class YieldCurveUtils
    {
        public static readonly IEnumerable<Model.ContextRelativeDate> ValidCurveDateTypes;

        static YieldCurveUtils()
        {
            // Dates in this set are kept out of the curve date choices, and listing a value twice
            // has no effect in a HashSet.
            var disallowedCRDTypes = new HashSet<ContextRelativeDateEnum>
            {
                ContextRelativeDateEnum.Yesterday,
                ContextRelativeDateEnum.UseBondClientSetting,
                ContextRelativeDateEnum.Today,
                ContextRelativeDateEnum.Yesterday,
            };
            // Where is lazy, so the filter runs again on each enumeration of this field.
            ValidCurveDateTypes = Model.ContextRelativeDate
                .DefaultFQLCompatibleDates
                .Where(n => !disallowedCRDTypes.Contains(n.DateEnum));
        }
    }
}
