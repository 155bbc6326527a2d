using BelreVo.Platform.Application.ICS.Application.InputMasks;
// Ignore Spelling: mask

namespace BelreVo.Platform.Application.ICS.Application.InputMasks
{
    /// <summary>
    /// Mask that verifies input is a positive floating point number.
    /// </summary>
    public class PositiveDoubleMask : IInputMask
    {
        /// <see>
        ///     <cref>BelreVo.Platform.Application.ICS.Application.InputMasks.IInputMask.Mask</cref>
        /// </see>
        public string Mask(string input)
        {
            string err = string.Empty;

            double value;
            // Parses with the current culture, so separators follow the user's locale. Empty or
            // null input fails to parse.
            if (!double.TryParse(input, out value))
            {
                err = ICS.Application.InputMasks.MaskStrings.InputNotFloatingPointNumber;
            }
            else if (value < 0)
            {
                err = ICS.Application.InputMasks.MaskStrings.NumberMustBePositiveFloatingPoint;
            }

            return err;
        }
    }
}
