/*
 * Resolves a PresentationRef to one of PowerPoint's open presentations. Matching uses the
 * open-presentation id when one is given and otherwise the full name, both case-insensitively.
 * FindByRefOrActive uses a non-null ref or falls back to the active presentation and throws when
 * neither resolves. FindByRefOrNull returns null when nothing matches.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using Microsoft.Office.Interop.PowerPoint;
using PowerPointPresentation = Microsoft.Office.Interop.PowerPoint.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
	public partial class PresentationByRefLocator : IPresentationByRefLocator
	{
		private readonly IPowerPointApplicationWrapper _application;

		public PresentationByRefLocator(IPowerPointApplicationWrapper applicationWrapper)
		{
			_application = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
		}

		/// <inheritdoc />
		public PowerPointPresentation FindByRefOrActive(PresentationRef presentationRef)
		{
			// A supplied ref never falls back to the active presentation; a ref with no match
			// throws even if a presentation is active.
			if (presentationRef != null)
			{
				return FindByRef(presentationRef);
			}

			if (!_application.HasActivePresentation)
			{
				// The error-code converter maps this exception to MissingActivePresentation.
				throw new PowerPointNoActivePresentationException();
			}

			return _application.ActivePresentation;
		}

		/// <inheritdoc />
		public PowerPointPresentation FindByRefOrNull(PresentationRef presentationRef)
		{
			foreach (var openPresentation in _application.GetOpenPresentations)
			{
				// When an id is present it is the only criterion: a presentation whose FullName
				// matches but whose id differs is skipped.
				if (!string.IsNullOrWhiteSpace(presentationRef.OpenPresentationId))
				{
					if (!OpenPresentationIdHelper.GetOpenPresentationId(openPresentation).Equals(
						presentationRef.OpenPresentationId,
						StringComparison.OrdinalIgnoreCase))
					{
						continue;
					}

					return openPresentation;
				}

				// The first open presentation whose name matches wins, so two open copies with the
				// same full name resolve to whichever the wrapper lists first.
				if (string.Equals(
						openPresentation.FullName,
						presentationRef.FullName,
						StringComparison.OrdinalIgnoreCase))
				{
					return openPresentation;
				}
			}

			return null;
		}

		/// <summary>
		/// Finds the open presentation that matches a ref (throws if none).
		/// </summary>
		private PowerPointPresentation FindByRef(PresentationRef presentationRef)
		{
			var presentation = FindByRefOrNull(presentationRef);

			if (presentation == null)
			{
				// The exception carries the requested id when one was given; either form maps to
				// the PresentationNotFound error code.
				throw !string.IsNullOrWhiteSpace(presentationRef.OpenPresentationId)
					? PowerPointPresentationNotFoundException.ForOpenPresentationId(presentationRef.OpenPresentationId)
					: new PowerPointPresentationNotFoundException();
			}

			return presentation;
		}
	}
}
