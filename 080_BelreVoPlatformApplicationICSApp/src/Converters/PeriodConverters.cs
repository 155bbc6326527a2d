namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using General;
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    /// <summary>
    ///     Provides a base converter class which converts a <see cref="Period"/> into a <see cref="string"/>.
    /// </summary>
    public abstract class PeriodToStringConverter : BaseConverter
    {
        #region Methods

        /// <summary>
        ///     Tests the input provided to the <see cref="IValueConverter.Convert"/> method.
        /// </summary>
        /// <param name="value">The <see cref="object"/> value being converted from
        ///     <see cref="IValueConverter.Convert"/>.</param>
        /// <param name="targetType">The <see cref="Type"/> of data being converted into.</param>
        /// <param name="period">When the function returns, contains the <see cref="PeriodData"/>
        ///     to be returned from the <see cref="IValueConverter.Convert"/> method, if the input
        ///     is valid; otherwise, a default <see cref="PeriodData"/> value for <see cref="Period.Unknown"/>.
        ///     Null (<c>Nothing</c> in Visual Basic) if the input is invalud.
        ///     This parameter is passed uninitialized.</param>
        /// <returns><c>true</c> if the input is valid; otherwise, <c>false</c>.</returns>
        protected static bool IsValidInput(object value, Type targetType, out PeriodData period)
        {
            // The Unknown entry is read first so the out value is set even on failure; this throws
            // if the dictionary has no Unknown key.
            period = Globals.PeriodDataDictionary[Period.Start];
            if (!(value is Period))
            {
                return false;
            }

            if (targetType == null)
            {
                return false;
            }

            // The assignability test accepts object targets as well as string targets.
            if (!targetType.IsAssignableFrom(typeof(string)))
            {
                return false;
            }

            // A Period missing from the dictionary leaves period as the default for its type, not
            // the Unknown entry, and returns false.
            if (!Globals.PeriodDataDictionary.TryGetValue((Period)value, out period))
            {
                return false;
            }

            return true;
        }

        #endregion
    }

    /// <summary>
    ///     Provides a converter which can convert a <see cref="Period"/> to its corresponding
    ///     name of <see cref="PeriodData.AbbreviatedName"/>.
    /// </summary>
    [ValueConversion(typeof(Period), typeof(string))]
    public class PeriodToNameConverter : PeriodToStringConverter
    {
        #region IValueConverter Implementation

        /// <summary>
        ///     Converts a <see cref="Period"/> to its <see cref="string"/> corresponding to name of
        ///     <see cref="PeriodData.AbbreviatedName"/>.
        /// </summary>
        /// <param name="value">The <see cref="Period"/> to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>The identifier of the specified <see cref="Period"/>.</returns>
        public override object Convert(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            // Invalid input returns UnsetValue, so the name from the Unknown entry is never shown.
            if (!IsValidInput(value, targetType, out var period))
            {
                return DependencyProperty.UnsetValue;
            }
            
            return period.AbbreviatedName;
        }

        #endregion
    }

    /// <summary>
    ///     Provides a converter which can convert a <see cref="Period"/> to its corresponding
    ///     name of <see cref="PeriodData.DisplayName"/>.
    /// </summary>
    [ValueConversion(typeof(Period), typeof(string))]
    public class PeriodToTooltipConverter : PeriodToStringConverter
    {
        #region IValueConverter Implementation

        /// <summary>
        ///     Converts a <see cref="Period"/> to its <see cref="string"/> corresponding to name of
        ///     <see cref="PeriodData.DisplayName"/>.
        /// </summary>
        /// <param name="value">The <see cref="Period"/> to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>The identifier of the specified <see cref="Period"/>.</returns>
        public override object Convert(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            // Same validation as PeriodToNameConverter; only the field returned differs.
            if (!IsValidInput(value, targetType, out var period))
            {
                return DependencyProperty.UnsetValue;
            }

            return period.DisplayName;
        }

        #endregion
    }
}
