namespace BelreVo.Platform.Application.ICS.Application.InputMasks
{
    /// <summary>
    /// Validating mask that tests a string is a positive integer.
    /// </summary>
    public class PositiveIntegerMask : IInputMask
    {
        /// <see>
        ///      <cref>BelreVo.Platform.Application.ICS.Application.InputMasks.IInputMask.Mask</cref>
        /// </see>
        public string Mask(string input)
        {
            string err = string.Empty;

            int value;
            // Values outside the Int32 range fail to parse and are reported as not being an
            // integer.
            if (!int.TryParse(input, out value))
            {
                err = MaskStrings.InputIsNotInteger;
            }
            else if (value <= 0)
            {
                err = MaskStrings.NumberMustBePositiveInteger;
            }

            return err;
        }
    }
}
