/*
 * Reduces several bound values to one result: EqualResult when the wrapped EqualityConverter
 * reports every checked pair equal, otherwise NotEqualResult. Both result properties read and
 * write the EqualityConverter itself, so assigning a new EqualityConverter replaces both results
 * as well.
 */
using System;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    public class AllEqualMultiConverter : IMultiValueConverter
    {
        private EqualityConverter _eqConverter;

        public object EqualResult
        {
            get { return EqualityConverter.EqualResult; }
            set { EqualityConverter.EqualResult = value; }
        }

        public object NotEqualResult
        {
            get { return EqualityConverter.NotEqualResult; }
            set { EqualityConverter.NotEqualResult = value; }
        }

        public EqualityConverter EqualityConverter
        {
            // Created lazily on first use, so EqualResult and NotEqualResult can be set before any
            // converter is assigned.
            get { return _eqConverter ?? (_eqConverter = new EqualityConverter()); }
            set { _eqConverter = value; }
        }

        public object Convert(object[] values,
                                     Type targetType, object parameter,
                                     System.Globalization.CultureInfo culture)
        {
            for (int i = 0; i < values.Length; i++)
            {
                // j starts at i, so each value is also compared with itself. For three values the
                // pairs are (0,0),(0,1),(0,2),(1,1),(1,2),(2,2). An empty array skips the loops
                // and yields EqualResult.
                for (var j = i; j < values.Length; j++)
                {
                    // The second value goes in as the converter parameter. The outcome is compared
                    // with NotEqualResult by object reference.
                    if (EqualityConverter.Convert(values[i], targetType,
                                                  values[j], culture) == NotEqualResult)
                        return NotEqualResult;
                }
            }
            return EqualResult;
        }

        public object[] ConvertBack(object value,
                                    Type[] targetTypes,
                                    object parameter,
                                    System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
