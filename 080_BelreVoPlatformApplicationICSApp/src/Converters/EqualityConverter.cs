namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.ComponentModel.Composition;
    using System.ComponentModel.Composition.Hosting;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;
    using log4net;
    using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;

    /// <summary>
    ///     Provides a converter which compares the value with the converter parameter and returns
    ///     <see cref="EqualResult"/> or <see cref="NotEqualResult"/>.
    /// </summary>
    [ValueConversion(typeof(object), typeof(object))]
    public class EqualityConverter : BaseConverter
    {
        #region Fields

        /// <summary>
        ///     The logger for this class.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(EqualityConverter));

        /// <summary>
        ///     The system wide preferences used to translate results into the user's language.
        /// </summary>
        [Import]
        private static ISystemWidePreferences _systemWidePreferences;

        #endregion

        #region Properties

        /// <summary>
        ///     Gets or sets the <see cref="object"/> returned when the value equals the parameter.
        /// </summary>
        /// <remarks>
        ///     Initialized to <c>true</c>.
        /// </remarks>
        public object EqualResult { get; set; }

        /// <summary>
        ///     Gets or sets the <see cref="object"/> returned when the value does not equal the parameter.
        /// </summary>
        /// <remarks>
        ///     Initialized to <c>false</c>.
        /// </remarks>
        public object NotEqualResult { get; set; }

        /// <summary>
        ///     Gets or sets the resource <see cref="Type"/> used to translate the result; when null the
        ///     result is returned untranslated.
        /// </summary>
        public Type ResourceType { get; set; }

        #endregion

        #region Construction

        /// <summary>
        ///     Initializes a new instance of the <see cref="EqualityConverter"/> class.
        /// </summary>
        public EqualityConverter()
        {
            // The result defaults to a boolean pair so the plain converter can drive a bool target
            // without any setup in XAML.
            EqualResult = true;
            NotEqualResult = false;
            // The preferences field is static, so the first instance builds the container and
            // later instances reuse it.
            if (_systemWidePreferences == null)
            {
                // Only the assembly holding SystemWidePreferences is cataloged, so an
                // ISystemWidePreferences export from any other assembly is never found here.
                var container = new CompositionContainer(
                    new BelreVo.Platform.Application.ICS.Core.OptimizedAssemblyCatalog(
                        typeof(BelreVo.Platform.Application.ICS.Model.SystemWidePreferences.SystemWidePreferences).Assembly));
                // GetExportedValue throws unless there is exactly one export, so construction
                // fails if that assembly exports none or several.
                _systemWidePreferences = container.GetExportedValue<ISystemWidePreferences>();
            }
        }

        #endregion

        #region IValueConverter Implementations

        /// <summary>
        ///     Compares the value with the parameter and returns the matching result.
        /// </summary>
        /// <param name="value">The <see cref="object"/> value to compare.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">The <see cref="object"/> to compare the value against.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns><see cref="EqualResult"/> if the value equals the parameter; otherwise, <see cref="NotEqualResult"/>.</returns>
        public override object Convert(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            // A null target type would make the assignability checks below throw, so the binding
            // gets UnsetValue instead.
            if (targetType == null)
            {
                Log.WarnFormat("{{{0}}}: target type is null", this);
                return DependencyProperty.UnsetValue;
            }

            // Static object.Equals is used, so two nulls count as equal, and a boxed 1 never
            // equals the string "1".
            var isEqual = Equals(value, parameter);
            var result = isEqual ? EqualResult : NotEqualResult;
            // A null result cannot go into a value-type target such as Visibility, so the binding
            // falls back to its FallbackValue instead.
            if (result == null && targetType.IsValueType)
            {
                Log.WarnFormat("{{{0}}}: result is null and target type is a value type", this);
                return DependencyProperty.UnsetValue;
            }

            // A null result skips the type check and passes on to reference-type targets.
            var resultType = result?.GetType();
            // For example, EqualResult = true bound to a Visibility target is rejected here rather
            // than handed to WPF.
            if (resultType != null && !targetType.IsAssignableFrom(resultType))
            {
                Log.WarnFormat("{{{0}}}: result is the wrong type; expected '{1}', got '{2}'", this, targetType, resultType);
                return DependencyProperty.UnsetValue;
            }

            if (Log.IsDebugEnabled)
            {
                Log.DebugFormat("{{{0}}}: Converting Equals('{1}', '{2}'); Equals: '{3}'; Result: '{4}'", this, value, parameter, isEqual, result);
            }

            // Translation runs after the type check, so the returned value is the translated
            // string even when the result was checked as another type.
            if (ResourceType != null && result != null)
            {
                result = _systemWidePreferences.GetStringBasedOnUserLanguage(ResourceType, result.ToString());
            }

            return result;
        }

        #endregion
    }
}
