/*
 * Turns a document reference value into tooltip text for WPF bindings, in one direction only.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using BelreVo.Platform.Application.ICS.Coi.Referencing;

namespace BelreVo.Platform.Application.ICS.Coi.Panes.References
{
    [ValueConversion(typeof(DocumentReferenceValue), typeof(String))]
    public class ReferenceItemTooltipConverter : IValueConverter
    {
        #region IValueConverter Implementation

        public Object Convert(Object value, Type targetType, Object parameter, CultureInfo culture) {
            // Any value that is not a DocumentReferenceValue, or a target type that cannot take a
            // string, yields UnsetValue, so the binding falls back to its own default.
            if (!(value is DocumentReferenceValue) || targetType == null || !targetType.IsAssignableFrom(typeof(String)))
                return DependencyProperty.UnsetValue;

            var val = (DocumentReferenceValue)value;
            // The order of preference is the description, then the raw value, then the resolved
            // value. Emptiness is tested only against the empty string.
            if (val.Description != String.Empty)
                return val.Description;

            if (val.RawValue != String.Empty)
                return val.RawValue;

            return val.ResolvedValue;
        }

        public Object ConvertBack(Object value, Type targetType, Object parameter, CultureInfo culture) {
            return DependencyProperty.UnsetValue;
        }

        #endregion
    }
}
