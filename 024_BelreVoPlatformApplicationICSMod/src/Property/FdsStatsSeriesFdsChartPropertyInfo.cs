/*
 * Holds the settings of a series statistics block and builds the attribute text that lists its
 * statistics. SetAllCustomStats stores every known series property info and keeps the stat ones as
 * custom stats. SetStatsDisplayMode and SetFrequencyType then recompute that list, adding
 * correlation stats back only in AllSeries mode with historical frequency. GetStatsString turns a
 * list of stats into name: formula entries. It fills each formula with the decimal places and date
 * format held here, and assigns a matching format to every correlation info it meets.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    public class FdsStatsSeriesFdsChartPropertyInfo : SeriesFdsChartPropertyInfo
    {
        public const string DefaultMdyyyyDateFormat = "M/d/yyyy";
        
        public static readonly string ShowCustomStatsPropertyName = "ShowCustomStats";
        public static readonly string CustomStatsPropertyName = "CustomStats";
        public static readonly string StatsDecimalPlacesPropertyName = "StatsDecimalPlaces";
        public static readonly string StatsDateFormatPropertyName = "StatsDateFormat";
        
        public const string CorrelationPropertyName = "CORREL";
        public const string RSquaredPropertyName = "R-SQUARED";

        /// <summary>
        /// Starts as Historical, so until SetFrequencyType is called only the display mode decides
        /// whether correlation stats appear.
        /// </summary>
        private FrequencyType _type = FrequencyType.Historical;
        private IEnumerable<SeriesFdsChartPropertyInfo> _allSeriesPropertyInfo;
        private StatsDisplayType _mode;

        private readonly ObservableProperty<bool> _showCustomStats;
        private ObservableCollectionProperty<SeriesFdsChartPropertyInfo> _customStats;
        private readonly ObservableProperty<int> _statsDecimalPlaces;
        private readonly ObservableProperty<string> _statsDateFormat;

        public FdsStatsSeriesFdsChartPropertyInfo(ICS_State state, FdsChartPropertyDefinition lb, bool editable)
            : base(state, lb, editable)
        {
            // Starts empty so the stat filters and GetStatsAttribute work on nothing, without
            // failing, before SetAllCustomStats runs.
            _allSeriesPropertyInfo = new List<SeriesFdsChartPropertyInfo>();
            _showCustomStats = CreateProperty(ShowCustomStatsPropertyName, false);
            // Defaults: custom stats hidden, two decimal places, and the month/day/year date
            // format.
            _statsDecimalPlaces = CreateProperty(StatsDecimalPlacesPropertyName, 2);
            _statsDateFormat = CreateProperty(StatsDateFormatPropertyName, DefaultMdyyyyDateFormat);
            _customStats = CreateCollection<SeriesFdsChartPropertyInfo>(CustomStatsPropertyName);
            
        }

        /// <summary>
        /// Set all the custom stats in _customStats.  If predefined stat is turned on, custom stats is a subset.
        /// Correl and R squared is not showed on multi-ticker charts.
        /// </summary>
        /// <param name="spis"></param>
        public void SetAllCustomStats(IDictionary<string, SeriesFdsChartPropertyInfo> spis)
        {
            // Unlike SetCustomStats, this ignores mode and frequency, so correlation infos stay
            // out until SetStatsDisplayMode or SetFrequencyType runs.
            _allSeriesPropertyInfo = spis.Values;
            var allCustomStats =
                _allSeriesPropertyInfo.Where(spi => spi.IsStat && !(spi is CorrelSeriesFdsChartPropertyInfo));
            CustomStats = allCustomStats;
        }

        public void SetStatsDisplayMode(StatsDisplayType mode)
        {
            _mode = mode;
            SetCustomStats();
        }

        /// <summary>
        /// Filter Statistics to display, based on the frequency type.  Spot is only there when frequency type is day
        /// </summary>
        /// <param name="type"></param>
        public void SetFrequencyType(FrequencyType type)
        {
            _type = type;
            SetCustomStats();
        }

        private void SetCustomStats()
        {
            // Both conditions must hold: AllSeries with Historical keeps correlation infos, while
            // any other mode or frequency leaves them out.
            if (_mode == StatsDisplayType.AllSeries && _type == FrequencyType.Historical)
            {
                // Display Correl and R-squared
                CustomStats = _allSeriesPropertyInfo.Where(spi => spi.IsStat);
            }
            else
            {
                // Don't display Correl, R-squared
                CustomStats =
                    _allSeriesPropertyInfo.Where(
                        spi => spi.IsStat && !(spi is CorrelSeriesFdsChartPropertyInfo));
            }
        }

        public bool ShowCustomStats
        {
            get { return _showCustomStats.Value; }
            set { _showCustomStats.Value = value; }
        }

        public IEnumerable<SeriesFdsChartPropertyInfo> CustomStats
        {
            get { return _customStats.Value; }
            set { _customStats.Reset(value); }
        }

        public int StatsDecimalPlaces
        {
            get { return _statsDecimalPlaces.Value; }
            set { _statsDecimalPlaces.Value = value; }
        }

        public string StatsDateFormat
        {
            get { return _statsDateFormat.Value; }
            set { _statsDateFormat.Value = value; }
        }

        public string CustomAttributeStats
        {
            // Only enabled custom stats take part.
            get { return GetStatsString(CustomStats.Where(stat => stat.IsStatEnabled)); }
        }

        public string GetStatsAttribute(IEnumerable<string> stats)
        {
            // Stats displayer uses the unlocalized name (or "key") to find an SPI.
            // Thus we limit our lookup to SeriesFdsChartPropertyInfo objects that
            // have an equal name.
            var spisn = new List<SeriesFdsChartPropertyInfo>();
            // Stats are appended in the order their names are requested. A name with no matching
            // stat adds nothing, and a repeated name adds its stats again.
            foreach (string stat in stats)
            {
                spisn.AddRange(_allSeriesPropertyInfo.Where(spi => spi.Name == stat && spi.IsStat));
            }
            return GetStatsString(spisn);
        }

        private string GetStatsString(IEnumerable<SeriesFdsChartPropertyInfo> spis)
        {
            // Time zone and time format come from this info's own Format, while date format and
            // decimal places come from the stats settings.
            var format = new FdsChartPropertyFormat
            {
                TimeZone = Format.TimeZone,
                TimeFormat = Format.TimeFormat,
                DateFormat = StatsDateFormat,
                DecimalPlaces = StatsDecimalPlaces
            };
            StringBuilder sb = new StringBuilder();
            foreach (var spi in spis)
            {
                var corrSpi = spi as CorrelSeriesFdsChartPropertyInfo;
                if (corrSpi != null)
                {
                    // Each correlation info in the list is assigned this format, so building the
                    // string changes those objects.
                    corrSpi.Format = format;
                }
                sb.Append(spi.StatName);
                sb.Append(": ");
                // StatFormula is a composite format string with {0} for decimal places and {1} for
                // the converted date format. With zero places, a pattern #.{0}F becomes #.0F and
                // is then rewritten to #I.
                sb.Append(string.Format(spi.StatFormula, StatsDecimalPlaces,
                    FdsChartProperty.GetFdsChartDateFormat(StatsDateFormat)).Replace("#.0F", "#I"));
                // Every entry, including the last, ends with a space.
                sb.Append(" ");
            }
            return sb.ToString();
        }
    }
}
