/*
 * Reports a null primitive-handler argument as an invalid-argument error whose message names the
 * offending parameter.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Exceptions
{
    public class ArgumentNullPrimitiveException : InvalidArgumentPrimitiveException
    {
        public ArgumentNullPrimitiveException(string paramName)
            : base($"Primitive handler argument cannot be null.\nParameter name: {paramName}")
        {
        }
    }
}
