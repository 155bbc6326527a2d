/*
 * Exception whose message includes the slide id when one is given: 7 yields "Slide (ID: 7) not
 * found." while null yields "Slide not found."
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Utilities.Office.OiRemote.Exceptions;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	[SafeClientMessage]
	public class PowerPointSlideNotFoundException : Exception
	{
		public PowerPointSlideNotFoundException(int? slideId = null) : base(
			slideId is { } id
			? $"Slide (ID: {id}) not found."
			: "Slide not found.")
		{
		}
	}
}
