using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    /// <summary>
    /// Statistics display state; the enums are stored as their description strings.
    /// </summary>
    public class AlvatecStatsState : IcsObject<AlvatecStatsStateElement>
    {
        internal AlvatecStatsState(AlvatecStatsStateElement fsse)
            : base(fsse)
        {
        }

        public AlvatecStatsState()
            : this(new AlvatecStatsStateElement())
        {
        }

        public StatsDisplayType StatsDisplayType
        {
            get
            {
                string display = XmlElement.StatsDisplayType;
                StatsDisplayType statsDisplayType;
                // A missing or unrecognised description falls back to StatsTickerValue instead of
                // throwing.
                if (!EnumExtensionMethods.TryGetEnumFromDescription(typeof(StatsDisplayType), display, out statsDisplayType))
                    return StatsDisplayType.StatsTickerValue;

                return statsDisplayType;
            }
            set
            {
                XmlElement.StatsDisplayType = EnumExtensionMethods.GetDescription(value);
            }
        }

        public LabelPosition LabelPosition
        {
            get
            {
                string val = XmlElement.LabelPosition;
                LabelPosition labelPosition;
                // Unknown or missing label positions read as None.
                if (!EnumExtensionMethods.TryGetEnumFromDescription(typeof(LabelPosition), val, out labelPosition))
                    return LabelPosition.None;

                return labelPosition;
            }
            set
            {
                XmlElement.LabelPosition = EnumExtensionMethods.GetDescription(value);
            }
        }
    }
}
