/*
 * Turns a document reference value into display text for WPF bindings, in one direction only.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using BelreVo.Platform.Application.ICS.Coi.Referencing;

namespace BelreVo.Platform.Application.ICS.Coi.Panes.References
{
    [ValueConversion(typeof(DocumentReferenceValue), typeof(String))]
    public class ReferenceItemValueConverter : IValueConverter
    {
        #region IValueConverter Implementation

        public Object Convert(Object value, Type targetType, Object parameter, CultureInfo culture) {
            if (!(value is DocumentReferenceValue) || targetType == null || !targetType.IsAssignableFrom(typeof(String)))
                return DependencyProperty.UnsetValue;

            var val = (DocumentReferenceValue)value;
            // Shows the resolved value when there is one, and otherwise the raw value in brackets.
            // For example, raw "abc" with resolved "" displays "[abc]".
            if (val.ResolvedValue != String.Empty)
                return val.ResolvedValue;
            return "[" + val.RawValue + "]";
        }

        /// <summary>
        /// Editing back is not supported, and UnsetValue leaves the source unchanged.
        /// </summary>
        public Object ConvertBack(Object value, Type targetType, Object parameter, CultureInfo culture) {
            return DependencyProperty.UnsetValue;
        }

        #endregion
    }
}
