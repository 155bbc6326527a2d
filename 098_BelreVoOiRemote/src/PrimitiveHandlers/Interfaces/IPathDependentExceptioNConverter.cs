using System;
using System.Threading.Tasks;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces
{
    /// <summary>
    /// Converts IO-related exceptions to PrivateOiRemoteClientError exceptions. This knows
    /// the distinction between a path that cannot be found (file or directory) and
    /// access to the path being denied.
    /// This will first check if the specified path is a directory and then if it is a file.
    /// </summary>
    public interface IPathDependentExceptionConverter
    {
        /// <summary>
        /// See <see cref="BelreVo.OiRemote.PrimitiveHandlers.Converters.PathDependentExceptionConverter"/>.
        /// </summary>
        /// <param name="path">the path being accessed/to access</param>
        /// <param name="action">method to perform action (usually IO) against path</param>
        /// <returns>task to await</returns>
        /// <exception cref="PrivateOiRemoteClientError">generates with specific error code based on exception</exception>
        Task HandleAsync(string path, Func<Task> action);
    }
}
