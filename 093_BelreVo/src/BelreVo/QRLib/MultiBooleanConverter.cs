/*
 * Combines several bound values into one bool for a WPF MultiBinding. The ConverterParameter picks
 * OR or AND, and the Inverse property negates the result.
 */
using System;
using System.Windows.Data;
using System.Windows;
using System.Windows.Controls;
using System.Globalization;

namespace BelreVo.QRLib
{
    public class MultiBooleanConverter : IMultiValueConverter
    {
        // Inverse the boolean ?
        public bool Inverse { get; set; }

        // Func that execute operation on all booleans
        // return calculated result
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The parameter must be a string or null. "and" selects AND; any other text, or null,
            // falls through to OR.
            string op = (string)parameter;

            switch (op)
            {
                default:
                case "or":
                    bool foundtrue = false;
                    foreach (object val in values)
                        if (val is bool)
                            foundtrue |= (bool)val;

                    if (Inverse) foundtrue = !foundtrue;

                    return foundtrue;
                case "and":
                    bool superRes = true;

                    foreach (object val in values)
                        if (val is bool)
                            superRes &= (bool)val;

                    if (Inverse) superRes = !superRes;

                    return superRes;
            }
        }

        // no need to implement, never call
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            // Always returns a single false, whatever values are bound.
            return new object[1] { false };
        }
    } 
}
