/*
 * Exception with the three standard constructors, so callers choose between no message, a message,
 * or a message plus inner exception; it has no SafeClientMessage attribute.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	public class PowerPointNoActiveSlideException : Exception
	{
		public PowerPointNoActiveSlideException()
		{
		}

		public PowerPointNoActiveSlideException(string message)
			: base(message)
		{
		}

		public PowerPointNoActiveSlideException(string message, Exception innerException)
			: base(message, innerException)
		{
		}
	}
}
