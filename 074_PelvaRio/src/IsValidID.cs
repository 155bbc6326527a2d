/*
 * Validates a corporate email address typed into a WPF binding, rejecting empty input and the
 * excluded domain before applying an email pattern, and returns a specific message for each kind
 * of failure.
 */
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows.Controls;

namespace PelvaRio
{
    //Email validation that will NOT allow any @belrevo.net address to pass.
    public class IsValidID : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            string input = value.ToString();
            if (string.IsNullOrEmpty(input)) return new ValidationResult(false, "Please enter your corporate email.");
            if (input.Contains("@belrevo.net")) return new ValidationResult(false, "Enter your corporate email instead of your belrevo.net ID.");

            // The lookahead also rejects the excluded domain regardless of case, which the
            // case-sensitive Contains check above does not.
            Regex email = new Regex(@"(^[^@\s]+@(?!belrevo\.net)[^@\s]+\.[^@\s]+$)", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            // First, check if we match email without @belrevo.net
            if (!email.IsMatch(input))
            {
                string[] parts = input.Split('@');
                // Example: "user@corp" splits into two parts with no period in the domain and gets
                // the period message; input with two @ signs falls through to the general message.
                if(parts.Length == 2 && !parts[1].Contains("."))
                {
                    return new ValidationResult(false, "Missing period (.) in domain name.");
                }


                return new ValidationResult(false, "Enter a valid corporate email.");
            }


            return new ValidationResult(true, null);
        }
    }
}
