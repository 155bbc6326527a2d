/*
 * Wraps the stats state element and converts its stored display type and label position strings to
 * enum values and back. Each enum value is stored as the text that
 * Core.EnumExtensionMethods.GetDescription gives for it and is parsed back with
 * TryGetEnumFromDescription, so both directions must agree on those descriptions.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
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
                // Missing or unrecognised text falls back to FirstSeries instead of throwing.
                if (!Core.EnumExtensionMethods.TryGetEnumFromDescription(typeof(StatsDisplayType), display, out statsDisplayType))
                    return StatsDisplayType.FirstSeries;

                return statsDisplayType;
            }
            set
            {
                // Writing always replaces the stored text with the description of the given value,
                // even when the last read fell back to the default.
                XmlElement.StatsDisplayType = Core.EnumExtensionMethods.GetDescription(value);
            }
        }

        public LabelPosition LabelPosition
        {
            get
            {
                string val = XmlElement.LabelPosition;
                LabelPosition labelPosition;
                // An unknown or missing position likewise reads as Left.
                if (!Core.EnumExtensionMethods.TryGetEnumFromDescription(typeof(LabelPosition), val, out labelPosition))
                    return LabelPosition.Left;

                return labelPosition;
            }
            set
            {
                XmlElement.LabelPosition = Core.EnumExtensionMethods.GetDescription(value);
            }
        }
    }
}
