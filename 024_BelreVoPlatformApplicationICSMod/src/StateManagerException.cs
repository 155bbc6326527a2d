using System;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	///     Defines an explicit exception that is fired when the State or State Manager
	///     has encountered an unexpected situation.  Typically, this exception will be fired
	///     by the State or StateManager
	/// </summary>
	public class StateManagerException : Exception
	{
		/// <summary>
		///     Initializes a new instance of the <see cref="StateManagerException" /> class.
		/// </summary>
		/// <param name="message">The message.</param>
		/// <param name="innerEx">The inner ex.</param>
		public StateManagerException(string message, Exception innerEx) : base(message, innerEx)
		{
		}
	}
}
