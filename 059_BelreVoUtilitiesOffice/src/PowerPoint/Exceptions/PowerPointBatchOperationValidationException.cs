/*
 * Exception whose only constructor takes the reason as its message; it carries the
 * SafeClientMessage attribute and is excluded from coverage.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.Utilities.Office.OiRemote.Exceptions;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	[SafeClientMessage]
	public class PowerPointBatchOperationValidationException : System.Exception
	{
		public PowerPointBatchOperationValidationException(string reason) : base(reason)
		{
		}
	}
}
