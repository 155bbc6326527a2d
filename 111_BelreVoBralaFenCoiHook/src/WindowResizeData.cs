/*
 * Reads a height and a width from the page's two-element array into positive doubles. A null array
 * throws ArgumentNullException. A wrong count, a null element, text that does not parse, or a
 * value of zero or below throws InvalidBrowserDataException. The values are checked in that order,
 * height before width.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Globalization;

namespace BelreVo.BralaFen.CoiHook
{
    public class WindowResizeData
    {
        public readonly double Height;
        public readonly double Width;

        public WindowResizeData(Array resizeArguments)
        {
            ValidateArguments(resizeArguments);
            // Numbers become text in the invariant culture, so 12.5 arrives as "12.5".
            var heightInString = Convert.ToString(resizeArguments.GetValue(0), CultureInfo.InvariantCulture);
            var widthInString = Convert.ToString(resizeArguments.GetValue(1), CultureInfo.InvariantCulture);

            // The page's sizes, text or numbers, are turned to text and parsed with the invariant
            // culture, so the decimal separator is a dot whatever the host's culture.
            if (!double.TryParse(heightInString, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out Height))
            {
                throw new InvalidBrowserDataException($"Unable to parse {heightInString} to double for the new Height of the window");
            }

            // Width is parsed the same way. AllowThousands lets "1,024" parse as 1024.
            if (!double.TryParse(widthInString, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out Width))
            {
                throw new InvalidBrowserDataException($"Unable to parse {widthInString} to double for the new Width of the window");
            }

            // Zero and negative sizes are rejected. Height is checked first, so when both are bad
            // only the height error is reported.
            if (Height <= 0)
            {
                throw new InvalidBrowserDataException($"Height cannot be less than or equal to zero. Height received is: {Height}");
            }

            if (Width <= 0)
            {
                throw new InvalidBrowserDataException($"Width cannot be less than or equal to zero. Width received is: {Width}");
            }
        }

        private void ValidateArguments(Array arguments)
        {
            if (arguments == null)
            {
                throw new ArgumentNullException("arguments");
            }

            // Exactly two elements are required: height, then width.
            if (arguments.Length != 2)
            {
                throw new InvalidBrowserDataException($"Incorrect number of arguments passed by the browser callback. Expected 2, received {arguments.Length}");
            }

            if (arguments.GetValue(0) == null || arguments.GetValue(1) == null)
            {
                throw new InvalidBrowserDataException("One or both of the arguments passed by the browser callback are null");
            }
        }
    }
}
