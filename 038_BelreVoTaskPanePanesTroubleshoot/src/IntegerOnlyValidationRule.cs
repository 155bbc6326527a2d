/*
 * Accepts a value only when its ToString() text parses as a 32-bit integer: "42" passes, while
 * "4.2" or "" fails with "Input is not an integer."
 */
using System;
using System.Globalization;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Panes.Troubleshooting
{
    public class IntegerOnlyValidationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            int i;
            return Int32.TryParse(value.ToString(), out i) ? new ValidationResult(true, null) : new ValidationResult(false, "Input is not an integer.");
        }
    }
}
