/*
 * Exception naming the missing tag in its message; the inner exception is optional, and the
 * parameterless constructor keeps the default message.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	public class PowerPointTagNotFoundException : Exception
	{
		public PowerPointTagNotFoundException()
		{

		}

		public PowerPointTagNotFoundException(string tagName, Exception inner = null)
			: base(string.Format("Tag with name {0} was not found", tagName), inner)
		{

		}

	}
}
