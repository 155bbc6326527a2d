/*
 * Maps an exception to the string error code reported to the host. The first matching case wins:
 * codes already carried by PrimitivesException come first, then Office-specific exceptions, then
 * file-system exceptions, with InternalError as the catch-all.
 */
using System;
using System.IO;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Converters
{
	internal static class PrimitivesErrorCodesConverter
	{
		internal static string ConvertFromException(Exception exception)
		{
			switch (exception)
			{
				case PrimitivesException primitivesException:
					return primitivesException.ErrorCode;

				// Excel
				case ExcelEditModeException:
					return "InvalidOperationInCellEditMode";
				case ExcelNoActiveWorkbookException:
					return "MissingActiveWorkbook";
				case ExcelRangeInvalidException
					or ExcelSheetInvalidException
					or ExcelSheetNotFoundException
					or ExcelSelectionInvalidException
					or ExcelWorkbookNotFoundException
					or ExcelShapeNotFoundException:
					return "InvalidArgument";

				// PowerPoint
				case PowerPointNoActivePresentationException:
					return "MissingActivePresentation";
				case PowerPointNoActiveSlideException:
					return "MissingActiveSlide";
				case PowerPointPresentationNotFoundException:
					return "PresentationNotFound";
				case PowerPointSlideNotFoundException
					or PowerPointSlideLayoutNotFoundException
					or PowerPointSlideMasterNotFoundException
					or PowerPointShapeNotFoundException
					or PowerPointAddTagFailedException:
					return "InvalidArgument";

				// Filesystem
				case FileNotFoundException or DirectoryNotFoundException or DriveNotFoundException:
					// These three derive from IOException, so this case must stay above the
					// IOException case or they would be reported as UnspecifiedIOError.
					return "ResourceNotFound";
				case UnauthorizedAccessException or System.Security.SecurityException:
					return "PermissionDenied";
				case IOException ioException:

					// Lower 16 bits of HResult hold the Win32 error code for these exceptions.
					// ERROR_FILE_EXISTS (0x50).
					const int errorFileExists = 0x50;

					// For example, an HResult of 0x80070050 masks to 0x50 and yields
					// ResourceAlreadyExists; any other low word yields UnspecifiedIOError.
					var win32Error = ioException.HResult & 0xFFFF;
					return win32Error is errorFileExists ? "ResourceAlreadyExists" : "UnspecifiedIOError";

				default:
					return "InternalError";
			}
		}
	}
}
