using System;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Mutable options holder with no validation. The *Changed flags are set and cleared by the
    /// caller.
    /// </summary>
    public class ApplicationOptionsInfo
    {
        #region attributes

        #region Cache
        /// <summary>
        /// DataCacheTtl is in days, and no range is checked here.
        /// </summary>
        public Boolean CacheTTLChanged { get; set; }
        public CacheMode DataCacheMode { get; set; }
        /// <summary>
        /// Time, in days, until cached data will be re-fetched
        /// </summary>
        public int DataCacheTtl { get; set; }
        #endregion

        public Boolean CacheModeChanged { get; set; }
        /// <summary>
        /// Usually when a new chart tool is added from a standard API page
        /// </summary>
        public Boolean RequiresChartRefetch { get; set; }

        public Boolean IndicatorsChanged { get; set; }

        /// <summary>
        /// Update the chart to show a full subscription update by default
        /// </summary>
        public Boolean DefaultUpdateToFullSubscription { get; set; }

        /// <summary>
        /// Whether the current chart should show gapped out plot lines
        /// </summary>
        public Boolean ShowPlotGaps { get; set; }

        /// <summary>
        /// Whether any drawing tools should snap to the grid
        /// </summary>
        public Boolean SnapDrawingToolsToSeries { get; set; }

        #endregion
    }
}
