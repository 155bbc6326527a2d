/*
 * Exception for a presentation lookup that found nothing, limited to three possible messages. The
 * public constructor gives the generic message, and the two static factories supply specific ones
 * through the private constructor.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.Utilities.Office.OiRemote.Exceptions;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	[SafeClientMessage]
	public class PowerPointPresentationNotFoundException
		: System.Exception
	{
		public PowerPointPresentationNotFoundException() :
			base("No open presentation matched the provided ref.")
		{
		}

		/// <summary>
		/// Private so only the factory methods below decide the message text.
		/// </summary>
		private PowerPointPresentationNotFoundException(string message) :
			base(message)
		{
		}

		public static PowerPointPresentationNotFoundException ForPresentationHasNoOpenWindows()
		{
			return new PowerPointPresentationNotFoundException("The presentation has no open windows.");
		}

		public static PowerPointPresentationNotFoundException ForOpenPresentationId(string openPresentationId)
		{
			// The id is inserted as given between single quotes; a null id leaves the quotes
			// empty.
			return new PowerPointPresentationNotFoundException(
				$"No open presentation matched OpenPresentationId='{openPresentationId}'.");
		}
	} //PowerPointPresentationNotFoundException
} //namespace
