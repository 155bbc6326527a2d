/*
 * Checks a WPF binding value as a string and fails validation when it is null or empty; any other
 * text passes.
 */
using System.Globalization;
using System.Windows.Controls;

namespace PelvaRio
{
    public class IsMandatory : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            if (string.IsNullOrEmpty((string) value))
            {
                return new ValidationResult(false, null);
            }

            return new ValidationResult(true, null);
        }
    }
}
