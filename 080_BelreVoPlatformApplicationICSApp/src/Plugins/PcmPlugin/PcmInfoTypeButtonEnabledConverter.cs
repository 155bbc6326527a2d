/*
 * Enables the info-type button only for ABS_SINGLE_POINT and ABS_SINGLE_RANGE, the two modes that
 * PcmPlugin's InfoTypeButton_Click toggles between. Null or non-PcmMode input yields UnsetValue.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using BelreVo.Platform.Application.ICS.Application.Converters;
using BelreVo.Platform.Application.ICS.General.PcmPlugin;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    [ValueConversion(typeof(PcmMode), typeof(Boolean))]
    public class PcmInfoTypeButtonEnabledConverter : BaseConverter
    {
        public override Object Convert(Object value, Type targetType, Object parameter, CultureInfo culture)
        {
            if (!(value is PcmMode))
                return DependencyProperty.UnsetValue;

            var pcmMode = (PcmMode)value;

            return pcmMode == PcmMode.ABS_SINGLE_POINT ||
                   pcmMode == PcmMode.ABS_SINGLE_RANGE;
        }
    }
}
