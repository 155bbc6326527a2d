/*
 * Carries two logging switches. Because this is a struct, both default to false.
 */
namespace BelreVo.Utilities.Atlas
{
    public struct LoggerOptions
    {
        public bool SendCallStackToClp;
        public bool LogRepeatedErrors;
    }
}
