using System;

namespace BelreVo.Platform.ApplicationInterface.Scripting
{
	/// <summary>
	/// <para>
	/// Describes the result of executing a component scripting action.
	/// Scripting actions return or call back with a ScriptResult object.
	/// </para>
	/// <para>
	/// The <see cref="Ok"/> ScriptResult instance can be used to identify generic successful
	/// processing of the scripting action. Alternatively, instances of ScriptResult can be created
	/// using a static helper method. For example:
	/// <c>return ScriptResult.Error("Some error occurred");</c>
	/// </para>
	/// </summary>
	public sealed class ScriptResult
	{
		/// <summary>
		/// Successful script result.
		/// </summary>
		public static ScriptResult Ok => new ScriptResult() { Success = true, ErrorMessage = string.Empty };

		/// <summary>
		/// Error script result.
		/// </summary>
		/// <param name="message">Some message that describes the nature of the error</param>
		/// <returns>A ScriptResult instance indicating failure of scripting action</returns>
		public static ScriptResult Error(string message) => new ScriptResult() { Success = false, ErrorMessage = message };

		/// <summary>
		/// Result of executing a script action with an error
		/// </summary>
		/// <param name="e">Exception describing the nature of the error</param>
		/// <returns>Error result of executing a script ction</returns>
		public static ScriptResult Error(Exception e) => new ScriptResult() { Success = false, ErrorMessage = e.Message };

		/// <summary>
		/// Set only through the factory members, so a result is immutable once created and Success
		/// is the single source of truth for the outcome.
		/// </summary>
		public bool Success { get; private set; }

		/// <summary>
		/// Empty for the success result; for Error(Exception) it carries only the exception's
		/// Message, not its type or stack trace.
		/// </summary>
		public string ErrorMessage { get; private set; }

		/// <summary>
		/// Private so that every instance comes from Ok or one of the Error overloads.
		/// </summary>
		private ScriptResult()
		{
		}
	}
}
