/*
 * Builds the user's choice from the array the page passes: ticker first, request second, and an
 * optional custom string third. The array must hold two or three non-null elements. The values are
 * logged as usage, then the custom string's double quotes are doubled. The request is only escaped
 * when EscapeRequestDoubleQuotes is called.
 */
using System;
using System.Linq;
using BelreVo.Utilities.Atlas;
using System.Collections.Generic;

namespace BelreVo.BralaFen.CoiHook
{
    public class UserInput
    {
        public readonly string Ticker;
        public readonly string CustomString;
        public readonly bool IsTickerACellRef;
        private const int USER_INPUT_MINIMAL_LENGTH = 2;
        private const int USER_INPUT_MAXIMAL_LENGTH = 3;

        public string Request { get; private set; }

        public UserInput(Array userInputArray)
        {
            ValidateArguments(userInputArray);

            var ticker = userInputArray.GetValue(0).ToString();
            // A leading "=" marks a cell reference. That "=" is then trimmed, along with
            // Constants.TickerDelimiters at both ends.
            IsTickerACellRef = ticker.StartsWith("=");
            Ticker = ticker.TrimStart('=').Trim(Constants.TickerDelimiters);
            Request = userInputArray.GetValue(1).ToString();
            // Null when only two elements arrive.
            CustomString = userInputArray.Length == USER_INPUT_MAXIMAL_LENGTH ? userInputArray.GetValue(2).ToString() : null;
            var usageLogJson = new Dictionary<string, string>() {
                { "APP", "Microsoft Excel" }, 
                { "Action", "UserInputLogging" },
                { "Ticker", Ticker }, 
                { "Request", Request },
                { "CustomString", CustomString }
            };
            // The log holds the raw values, before any quote escaping.
            Log.Usage("=ALVATEC Autocomplete", usageLogJson);
            if (CustomString != null)
            {
                // Example: ab"c becomes ab""c.
                CustomString = CustomString.Replace("\"", "\"\"");
            }
        }

        private void ValidateArguments(Array arguments)
        {
            if (arguments == null)
            {
                throw new ArgumentNullException("arguments");
            }

            // Two or three elements only; 1 or 4 elements throw.
            if (arguments.Length < USER_INPUT_MINIMAL_LENGTH || arguments.Length > USER_INPUT_MAXIMAL_LENGTH)
            {
                throw new InvalidBrowserDataException($"Incorrect number of User Input arguments passed by the browser callback. Expected between {USER_INPUT_MINIMAL_LENGTH} and {USER_INPUT_MAXIMAL_LENGTH}, received {arguments.Length}");
            }

            if (arguments.Cast<object>().Any(a => a == null))
            {
                throw new InvalidBrowserDataException("One of the arguments passed by the browser callback is null");
            }
        }

        /// <summary>
        /// Each call doubles the quotes again, so two calls turn " into """".
        /// </summary>
        public void EscapeRequestDoubleQuotes()
        {
            Request = Request.Replace("\"", "\"\"");
        }
    }
}
