/*
 * Exception with a single parameterless constructor that always uses the fixed
 * no-active-presentation message; marked with SafeClientMessage and excluded from coverage.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.Utilities.Office.OiRemote.Exceptions;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	[SafeClientMessage]
	public class PowerPointNoActivePresentationException
		: System.Exception
	{
		public PowerPointNoActivePresentationException() :
			base("No active presentation found.")
		{
		}
	} //PowerPointNoActivePresentationException
} //namespace
