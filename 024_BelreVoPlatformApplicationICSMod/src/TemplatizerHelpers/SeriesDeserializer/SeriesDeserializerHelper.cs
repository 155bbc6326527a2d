using System.Collections.Generic;
using System.Diagnostics.Contracts;
using JetBrains.Annotations;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer
{
    /// <summary>
    /// Resolves a series' behavior when deserializing a template.
    /// </summary>
    internal static class SeriesDeserializerHelper
    {
        /// <summary>
        /// Get series behavior, preferring the behavior in the template over the one in the catalog.
        /// </summary>
        /// <param name="series">The series object containing series attributes.</param>
        /// <param name="icsSeriesInfoMap">The catalog of dynamic series information.</param>
        /// <param name="icsVariableMap">The catalog series where series id is the key.</param>
        /// <param name="state">The catalog of drawstyle / series information.</param>
        public static SeriesBehavior GetSeriesBehaviorFromSeriesInTemplate([NotNull] Series series, [NotNull] IDictionary<string, SeriesInfo> icsSeriesInfoMap, [NotNull] IDictionary<string, IcsVariable> icsVariableMap, [NotNull] ICS_State state)
        {
            Contract.Requires(series != null);
            Contract.Requires(icsSeriesInfoMap != null);
            Contract.Requires(icsVariableMap != null);
            Contract.Requires(state != null);

            var name = series.Name;
            SeriesInfo icsSeriesInfo;
            // A name found in the info map wins; otherwise the catalog variable's Type picks the
            // draw style.
            if (!icsSeriesInfoMap.TryGetValue(name, out icsSeriesInfo))
            {
                IcsVariable icsVar = null;
                icsVariableMap.TryGetValue(name, out icsVar);
                // With no catalog variable the draw style falls back to an empty string, and
                // getSeries is asked for that.
                var seriesDrawstyle = icsVar != null ? icsVar.Type : string.Empty;
                icsSeriesInfo = state.GetSeriesCollection().getSeries(seriesDrawstyle);
            }

            return icsSeriesInfo.Behavior;
        }
    }
}
