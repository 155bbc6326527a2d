using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.Model.ChartTypes;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    /// <summary>
    /// One plot of directive content; its series may later be replaced or modified by foreach
    /// directives, keyed by series index.
    /// </summary>
    public class PlotContent
    {
        #region Variables

        public readonly IEnumerable<SeriesContent> SeriesChildren;

        /// <summary>
        /// Series that are replaced because of foreach
        /// </summary>
        public IEnumerable<KeyValuePair<int, SeriesContent>> ReplaceSeriesChildren;

        /// <summary>
        /// Series that are modified because that is what the foreach is iterating should be moved from 'SeriesChildren' to
        /// here - move to LEGEND = ON
        /// </summary>
        public IEnumerable<KeyValuePair<int, SeriesContent>> ModifySeriesChildren;

        public Dictionary<string, string> Attributes;

        public PlotDataModeInfo PlotDataMode;

        #endregion

        #region Constructors

        /// <summary>
        /// Both series maps start as empty dictionaries, so IsEmpty can call Any on them without
        /// null checks.
        /// </summary>
        public PlotContent(IEnumerable<SeriesContent> series)
        {
            Contract.Requires(series != null);

            SeriesChildren = series;
            Attributes = new Dictionary<string, string>();

            PlotDataMode = null;

            ReplaceSeriesChildren = new Dictionary<int, SeriesContent>();
            ModifySeriesChildren = new Dictionary<int, SeriesContent>();
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Checks if there is any content in this plot
        /// </summary>
        /// <returns></returns>
        public bool IsEmpty()
        {
            return !SeriesChildren.Any()
                && !ReplaceSeriesChildren.Any() && !ModifySeriesChildren.Any() && !Attributes.Any() && PlotDataMode == null;
        }

        #endregion
    }
}
