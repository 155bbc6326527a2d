/*
 * Exception for a failed tag addition that offers the three standard constructors: none, a
 * message, or a message with an inner exception.
 */
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	public class PowerPointAddTagFailedException : System.Exception
	{
		public PowerPointAddTagFailedException()
		{
		}

		public PowerPointAddTagFailedException(string message)
			: base(message)
		{
		}

		public PowerPointAddTagFailedException(string message, System.Exception inner)
			: base(message, inner)
		{
		}
	}
}
