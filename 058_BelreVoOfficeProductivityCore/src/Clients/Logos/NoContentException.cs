/*
 * The logo connector raises this exception when the service answers with status 204, and
 * SearchForLogos catches it to leave that result without an image. The parameterless constructor
 * uses the message "No content.".
 */
using System;
using System.Runtime.Serialization;

namespace BelreVo.Office.Productivity.Core.Clients.Logos
{
    public class NoContentException : Exception
    {
        private const string DefaultMessage = "No content.";

        public NoContentException() : base(DefaultMessage)
        {
        }

        public NoContentException(string message) : base(message)
        {
        }

        public NoContentException(string message, Exception inner) : base(message, inner)
        {
        }

        protected NoContentException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
