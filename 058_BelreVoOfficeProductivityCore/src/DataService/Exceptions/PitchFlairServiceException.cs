/*
 * Exception carrying a technical message, a message meant for the user, and any input errors.
 * Constructors without an error payload always use the default user message. Constructors taking a
 * PitchFlairError copy its user message and input errors when they are present.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.Office.Productivity.Core.DataService.Exceptions
{
    public class PitchFlairServiceException : Exception
    {
        private const string DefaultUserMessage =
            "We're sorry — there was an issue generating this slide. Please try again, or " +
            "contact BelreVo support if the problem persists.";

        /// <summary>
        /// Stays null when the parameterless constructor is used.
        /// </summary>
        public string ErrorMessage { get; }
        public string UserMessage { get; }
        /// <summary>
        /// Set only by the two constructors that take a PitchFlairError and null otherwise; with
        /// those constructors, a missing payload or list yields an empty list rather than null.
        /// </summary>
        public IReadOnlyList<PitchFlairErrorInputError> InputErrors { get; }

        public PitchFlairServiceException() : base()
        {
            UserMessage = DefaultUserMessage;
        }

        public PitchFlairServiceException(string message)
            : base(message)
        {
            UserMessage = DefaultUserMessage;
            ErrorMessage = message;
        }

        public PitchFlairServiceException(string message, System.Exception innerException)
            : base(message, innerException)
        {
            UserMessage = DefaultUserMessage;
            ErrorMessage = message;
        }

        public PitchFlairServiceException(string message, PitchFlairError error) : base(message)
        {
            ErrorMessage = message;
            // A null error, null details, or an empty user message falls back to the default text;
            // for example, UserMessage "" gives DefaultUserMessage.
            UserMessage = string.IsNullOrEmpty(error?.Error?.UserMessage) ? DefaultUserMessage : error.Error.UserMessage;
            InputErrors = error?.Error?.InputErrors ?? new List<PitchFlairErrorInputError>();
        }

        public PitchFlairServiceException(string message, PitchFlairError error, System.Exception innerException) : base(message, innerException)
        {
            ErrorMessage = message;
            UserMessage = string.IsNullOrEmpty(error?.Error?.UserMessage) ? DefaultUserMessage : error.Error.UserMessage;
            InputErrors = error?.Error?.InputErrors ?? new List<PitchFlairErrorInputError>();
        }
    }
}
