/*
 * Exception thrown when a SettingsClient cannot be constructed. This happens either because
 * configuration disables the server or because repeated connect failures have put the client into
 * failure mode. The protected constructor supports serialization.
 */
using System;
using System.Runtime.Serialization;

namespace BelreVo.Utilities.Atlas.Settings
{
    [Serializable]
    public class ClientCreationFailedException : Exception
    {
        private const string DefaultMessage = "SettingsClient creation failed";
        public ClientCreationFailedException() : base(DefaultMessage) { }
        public ClientCreationFailedException(String message) : base(message) { }
        public ClientCreationFailedException(string message, System.Exception inner) : base(message, inner) { }
        protected ClientCreationFailedException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
