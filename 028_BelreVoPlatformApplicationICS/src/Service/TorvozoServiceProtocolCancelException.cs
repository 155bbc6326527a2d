using System;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// <see cref="Exception"/> thrown when a request to TORVOZO third pipe is cancelled.
    /// </summary>
    internal class TorvozoServiceProtocolCancelException : Exception
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="TorvozoServiceProtocolCancelException"/> class.
        /// </summary>
        /// <param name="message">The error message that explains the reason for the exception.</param>
        public TorvozoServiceProtocolCancelException(string message) : base(message)
        { }

        #endregion
    }
}
