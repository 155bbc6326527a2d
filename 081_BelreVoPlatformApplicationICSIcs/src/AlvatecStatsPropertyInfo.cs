/*
 * Wraps the statistics display settings of a series: the list of statistic names, whether custom
 * statistics are shown, the number of decimal places and the date format. Every property except
 * ShowCustomStats passes straight through to the element. That flag is stored in the XML as text
 * and converted on each access.
 */
using System.Globalization;

using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class AlvatecStatsPropertyInfo : IcsObject<ALVATECStatsSeriesPropertyInfoElement>
    {
        internal AlvatecStatsPropertyInfo(ALVATECStatsSeriesPropertyInfoElement fsspie)
            : base(fsspie)
        {
        }

        public AlvatecStatsPropertyInfo()
            : this(new ALVATECStatsSeriesPropertyInfoElement())
        {
        }

        public string[] ALVATECStats
        {
            get
            {
                return this.XmlElement.Stats;
            }
            set
            {
                this.XmlElement.Stats = value;
            }
        }

        public bool ShowCustomStats
        {
            get
            {
                // Any text other than "true" in any letter case, including a missing value, reads
                // as false.
                return string.Equals(this.XmlElement.ShowCustomStats, "true", System.StringComparison.OrdinalIgnoreCase);
            }
            set
            {
                // bool.ToString writes "True" or "False", and the case-insensitive comparison in
                // the getter reads either back correctly.
                this.XmlElement.ShowCustomStats = value.ToString(CultureInfo.InvariantCulture);
            }
        }

        public int? StatsDecimalPlaces
        {
            get
            {
                // A null here means no decimal place count is stored in the element.
                return this.XmlElement.StatsDecimalPlaces;
            }
            set
            {
                this.XmlElement.StatsDecimalPlaces = value;
            }
        }

        public string StatsDateFormat
        {
            get
            {
                return this.XmlElement.StatsDateFormat;
            }
            set
            {
                this.XmlElement.StatsDateFormat = value;
            }
        }
    }
}
