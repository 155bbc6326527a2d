using BelreVo.OiRemote.Shims.Models;

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Errors come back as a message string, not an exception. Callers must treat any non-empty
    /// string as failure.
    /// </summary>
    public interface IActiveGraphCommandShim
    {
        /// <summary>
        /// Process an Active Graph Command using a given ActiveGraphCommandOptions.
        /// </summary>
        /// <param name="options">Active Graph Command Options.</param>
        /// <returns>An empty string for a successful operation, otherwise an error message.</returns>
        string ProcessCommand(ActiveGraphCommandOptions options);
    }
}
