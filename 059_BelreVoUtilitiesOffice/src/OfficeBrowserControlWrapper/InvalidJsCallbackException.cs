using System;
namespace BelreVo.Utilities.Office.OfficeBrowserControlWrapper
{
    /// <summary>
    /// Thrown when trying to invoke JavaScript functions that weren't registered or weren't properly registered
    /// </summary>
    public class InvalidJsCallbackException : Exception
    {
        /// <summary>
        /// Carries only a message; no inner exception is kept.
        /// </summary>
        public InvalidJsCallbackException(string message)
            : base(message)
        {
        }
    }
}
