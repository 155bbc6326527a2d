/*
 * A leaf of the series menu tree wrapping one series behavior group. It exposes the group's Id and
 * keeps the node's Name in step with the group's Description whenever the group is replaced.
 * Intraday support is computed once from the series present at construction and does not follow
 * later group changes.
 */
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;

namespace BelreVo.Platform.Application.ICS.Application.SeriesBrowser
{
    public class SeriesItem : SeriesMenuNode
    {
        private readonly ObservableProperty<SeriesBehaviorGroup> _seriesGroup;
        private readonly bool _supportsIntraday;

        public string SeriesId
        {
            get
            {
                return SeriesGroup.Id;
            }
        }

        public bool SupportsIntraday
        {
            get
            {
                return _supportsIntraday;
            }
        }

        internal SeriesBehaviorGroup SeriesGroup
        {
            get
            {
                return _seriesGroup.Value;
            }
            set
            {
                // Null is rejected here as in the constructor, so SeriesId never reads the Id of a
                // null group.
                Requires.NotNull(value);
                _seriesGroup.Value = value;
            }
        }

        public SeriesItem(SeriesMenuNode parent, SeriesBehaviorGroup seriesGroup) : base(parent)
        {
            Requires.NotNull(seriesGroup);

            // True if at least one series in the group supports intraday mode. An empty group
            // gives false.
            _supportsIntraday = seriesGroup.Series.Any(ser => ser.SupportsIntradayMode());
            _seriesGroup = CreateProperty("SeriesGroup", seriesGroup);
            // The callback copies the group's Description into Name each time SeriesGroup changes.
            this.Bind(si => si.SeriesGroup, UpdateSeriesNameWhenSeriesGroupChanges, true);
        }

        private void UpdateSeriesNameWhenSeriesGroupChanges(SeriesBehaviorGroup group)
        {
            Name = group.Description;
        }
    }
}
