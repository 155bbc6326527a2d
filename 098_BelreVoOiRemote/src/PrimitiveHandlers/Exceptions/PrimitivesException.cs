using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Exceptions
{
    /// <summary>
    /// An exception thrown by the primitives framework.
    /// </summary>
    public class PrimitivesException : Exception
    {
        /// <summary>
        /// Gets the error code.  This error code is used to identify an error, but it is not necessarily
        /// user-readable.
        /// </summary>
        public string ErrorCode { get; }

        /// <summary>
        /// Initialize a new instance of <see cref="PrimitivesException"/>.
        /// </summary>
        /// <param name="errorCode">The error code.  This should be something meaningful to the computer, not necessarily human readable.</param>
        public PrimitivesException(string errorCode)
            : this(errorCode, CreateDefaultMessage(errorCode))
        { }

        /// <summary>
        /// Initialize a new instance of <see cref="PrimitivesException"/>.
        /// </summary>
        /// <param name="errorCode">The error code.  This should be something meaningful to the computer, not necessarily human readable.</param>
        /// <param name="message">The error message.</param>
        public PrimitivesException(string errorCode, string message)
            : this(errorCode, message, null)
        { }

        /// <summary>
        /// Initialize a new instance of <see cref="PrimitivesException"/>.
        /// </summary>
        /// <param name="errorCode">The error code.  This should be something meaningful to the computer, not necessarily human readable.</param>
        /// <param name="innerException">The inner exception.</param>
        public PrimitivesException(string errorCode, Exception innerException)
            : this(errorCode, CreateDefaultMessage(errorCode), innerException)
        { }

        /// <summary>
        /// Initialize a new instance of <see cref="PrimitivesException"/>.
        /// </summary>
        /// <param name="errorCode">The error code.  This should be something meaningful to the computer, not necessarily human readable.</param>
        /// <param name="message">The error message.</param>
        /// <param name="innerException">The inner exception.</param>
        public PrimitivesException(string errorCode, string message, Exception innerException)
            : base(message, innerException)
        {
            // Every constructor chain ends here, so a null code throws ArgumentNullException
            // instead of producing an exception with no code. Callers identify the error by this
            // code, not by the message.
            ErrorCode = errorCode ?? throw new ArgumentNullException(nameof(errorCode));
        }

        /// <summary>
        /// Returns the default message that should be associated to the exception.
        /// </summary>
        private static string CreateDefaultMessage(string errorCode)
        {
            // Example: the code "InvalidArgument" gives a message whose second line reads
            // "Primitives error code: InvalidArgument".
            return $"A primitive handler failed.\nPrimitives error code: {errorCode}";
        }
    }
}
