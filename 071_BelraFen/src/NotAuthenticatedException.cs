/*
 * Signals that no user is authenticated. CredentialManager catches it and then skips further login
 * attempts that do not prompt the user.
 */
using System;
using System.Runtime.Serialization;

namespace BelraFen
{
	public class NotAuthenticatedException : Exception
	{
		private const string DefaultMessage = "User not authenticated.";

		public NotAuthenticatedException() : base(DefaultMessage)
		{ }

		public NotAuthenticatedException(string message) : base(message)
		{ }

		public NotAuthenticatedException(string message, Exception inner) : base(message, inner)
		{ }

		protected NotAuthenticatedException(SerializationInfo info, StreamingContext context) : base(info, context)
		{ }
	}
}
