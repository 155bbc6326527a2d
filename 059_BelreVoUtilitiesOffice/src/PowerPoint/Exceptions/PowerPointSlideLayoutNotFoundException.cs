/*
 * Exception for a missing slide layout, with the three standard constructors taking nothing, a
 * message, or a message plus an inner exception.
 */
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	public class PowerPointSlideLayoutNotFoundException : System.Exception
	{
		public PowerPointSlideLayoutNotFoundException()
		{
		}

		public PowerPointSlideLayoutNotFoundException(string message)
			: base(message)
		{
		}

		public PowerPointSlideLayoutNotFoundException(string message, System.Exception inner)
			: base(message, inner)
		{
		}
	}
}
