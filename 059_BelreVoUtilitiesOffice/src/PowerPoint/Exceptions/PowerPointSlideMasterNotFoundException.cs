/*
 * Exception for a missing slide master, with the three standard constructors taking nothing, a
 * message, or a message plus an inner exception.
 */
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	public class PowerPointSlideMasterNotFoundException : System.Exception
	{
		public PowerPointSlideMasterNotFoundException()
		{
		}

		public PowerPointSlideMasterNotFoundException(string message)
			: base(message)
		{
		}

		public PowerPointSlideMasterNotFoundException(string message, System.Exception inner)
			: base(message, inner)
		{
		}
	}
}
