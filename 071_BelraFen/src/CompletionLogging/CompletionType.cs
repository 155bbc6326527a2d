/*
 * Gives two outcome values, SUCCESS and FAIL.
 */
namespace BelraFen.CompletionLogging
{
    public enum CompletionType
    {
        /// <summary>
        /// As the first member it is 0, so it is the default value.
        /// </summary>
        SUCCESS,
        FAIL,
    }
}
