/*
 * Maps a PcmMode binding value to the caption text of the info-type button by looking it up in a
 * static table. A null or non-PcmMode value returns UnsetValue.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using BelreVo.Platform.Application.ICS.Application.Converters;
using BelreVo.Platform.Application.ICS.General.PcmPlugin;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    [ValueConversion(typeof(PcmMode), typeof(String))]
    public class PcmInfoTypeButtonContentConverter : BaseConverter
    {
        private const String PointInfo = "Point Info";

        private const String RangeInfo = "Range Info";

        private static readonly Dictionary<PcmMode, String> ModeToTextMapping =
            new Dictionary<PcmMode, String>
                {
                    { PcmMode.ABS_SINGLE_RANGE, PointInfo },
                    { PcmMode.ABS_SINGLE_POINT, RangeInfo },
                    { PcmMode.ABS_SINGLE_RANGE, RangeInfo },
                    { PcmMode.ABS_SINGLE_RANGE, RangeInfo }
                };

        public override Object Convert(Object value, Type targetType, Object parameter, CultureInfo culture)
        {
            // The is-check also rejects null, since a null value matches no type pattern.
            if (!(value is PcmMode))
                return DependencyProperty.UnsetValue;

            var pcmMode = (PcmMode)value;

            // The indexer throws KeyNotFoundException for a mode that has no entry in the table,
            // instead of returning UnsetValue.
            return ModeToTextMapping[pcmMode];
        }
    }
}
