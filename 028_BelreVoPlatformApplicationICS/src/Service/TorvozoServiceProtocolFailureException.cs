using System;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// <see cref="Exception"/> thrown when ICS_Data_Fetcher fails a request.
    /// </summary>
    internal class TorvozoServiceProtocolFailureException : Exception
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="TorvozoServiceProtocolFailureException"/> class.
        /// </summary>
        /// <param name="message">The error message that explains the reason for the exception.</param>
        public TorvozoServiceProtocolFailureException(string message) : this(message, null)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="TorvozoServiceProtocolFailureException"/> class.
        /// </summary>
        /// <param name="message">The error message that explains the reason for the exception.</param>
        /// <param name="innerException">The exception that is the cause of the current exception, or a null reference.</param>
        public TorvozoServiceProtocolFailureException(string message, Exception innerException) : base(message, innerException)
        { }

        #endregion
    }
}
