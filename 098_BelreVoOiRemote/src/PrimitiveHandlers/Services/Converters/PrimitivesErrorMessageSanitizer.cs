/*
 * Chooses the human-readable message sent with an error. A non-blank override wins. Otherwise the
 * exception's own message is used when it is judged exposable. If neither applies, a fixed
 * sentence keyed by the error code is used, so a message is always returned.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Exceptions;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Converters
{
	static class PrimitivesErrorMessageSanitizer
	{
		public static string Sanitize(
			Exception exception,
			string errorCode,
			string hostMessageOverride = null)
		{
			if (!string.IsNullOrWhiteSpace(hostMessageOverride))
			{
				return hostMessageOverride;
			}

			// The exception message is returned verbatim, so only exceptions that pass the checks
			// below ever have their text reach the host.
			if (CanExposeExceptionMessage(exception))
			{
				return exception.Message;
			}

			return CreateDefaultHostMessage(errorCode);
		}

		private static Boolean CanExposeExceptionMessage(Exception exception)
		{
			if (exception == null || string.IsNullOrWhiteSpace(exception.Message))
			{
				return false;
			}

			// Any wrapped exception blocks exposure, even for InvalidArgumentPrimitiveException,
			// because the outer message may embed details from the inner one.
			if (exception.InnerException != null)
			{
				return false;
			}

			if (exception is InvalidArgumentPrimitiveException)
			{
				return true;
			}

			// Any other exception type is exposed only when its SafeMessage extension returns
			// non-null for a null argument.
			return exception.SafeMessage(null) != null;
		}

		/// <summary>
		/// A code missing from this table, or a null code, falls to the generic discard message.
		/// </summary>
		private static String CreateDefaultHostMessage(String errorCode) =>
			errorCode switch
			{
				"InvalidArgument" => "One or more arguments are invalid.",
				"MissingActiveWorkbook" => "No active workbook is available.",
				"InvalidOperationInCellEditMode" =>
					"The operation is not allowed while Excel is in cell edit mode.",
				"MissingActivePresentation" => "No active presentation is available.",
				"MissingActiveSlide" => "No active slide is available.",
				"PresentationNotFound" => "The referenced presentation was not found.",
				"ResourceNotFound" => "The requested resource was not found.",
				"SlideNotFound" => "The referenced slide was not found.",
				"ShapeNotFound" => "The referenced shape was not found.",
				"ShapeTagReadFailed" => "The shape's link tag could not be read.",
				"LinkedFileUnavailable" => "The linked file could not be read.",
				"LinkedFileInvalidFormat" => "The linked file is not a valid Office file.",
				"ShapeHasNoPresLinks" => "The shape has no linked content.",
				"PermissionDenied" => "Permission denied.",
				"IsADirectory" => "The specified path points to a directory.",
				"ResourceAlreadyExists" => "The requested resource already exists.",
				"UnspecifiedIOError" => "An I/O error occurred.",
				"LockedShape" => "The shape is locked.",
				"InvalidShapeType" => "The operation is not supported for this shape type.",
				"InternalError" => "An internal error occurred.",
				_ => "An unexpected error occurred.",
			};
	}
}
