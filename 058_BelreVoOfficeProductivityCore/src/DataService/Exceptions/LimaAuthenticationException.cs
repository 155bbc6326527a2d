/*
 * Exception for authentication failures, thrown by the executor interceptor when a response
 * carries its no-auth-token status code. The parameterless constructor supplies a default message,
 * and the protected constructor restores the exception during serialization.
 */
using System;
using System.Runtime.Serialization;

namespace BelreVo.Office.Productivity.Core.DataService.Exceptions
{
    public class LimaAuthenticationException : Exception
    {
        private const string DefaultMessage = "User not authenticated.";

        public LimaAuthenticationException() : base(DefaultMessage) { }
        public LimaAuthenticationException(string message) : base(message) { }
        public LimaAuthenticationException(string message, Exception inner) : base(message, inner) { }
        protected LimaAuthenticationException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
