/*
 * Opens a presentation supplied as base64 text. The text is decoded, the bytes are written to a
 * uniquely named .pptx file in the temp folder, and that file is opened through the PowerPoint
 * wrapper. The open-presentation id and full name are returned. Deleting the temp file is always
 * handed to a cleanup scheduler, which by default runs it on a background task after a delay.
 */
using System;
using System.IO;
using System.IO.Abstractions;
using System.Threading.Tasks;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using Microsoft.Office.Core;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
	public partial class OpenPresentationFromBase64Service : IOpenPresentationFromBase64Service
	{
		private readonly IPowerPointApplicationWrapper _applicationWrapper;

		/// <summary>
		/// Delay before deleting the temp file to allow PowerPoint to release its file handle.
		/// </summary>
		private static readonly TimeSpan CleanupDelay = TimeSpan.FromSeconds(5);

		private readonly IFileSystem _fileSystem;
		private readonly Action<Action> _scheduleCleanup;

		/// <param name="applicationWrapper">The PowerPoint application wrapper.</param>
		/// <param name="fileSystem">The file system for persisting the temp file before PowerPoint opens it.</param>
		/// <param name="scheduleCleanup">Optional scheduler for deferred cleanup. When null, cleanup runs in the background after <see cref="CleanupDelay" />.</param>
		public OpenPresentationFromBase64Service(
			IPowerPointApplicationWrapper applicationWrapper,
			IFileSystem fileSystem,
			Action<Action> scheduleCleanup = null)
		{
			_applicationWrapper = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
			_fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));

			// An injected scheduler replaces both the background task and the delay, so it
			// controls when, or whether, the delete runs.
			_scheduleCleanup = scheduleCleanup ?? (action =>
			{
				Task.Run(async () =>
				{
					await Task.Delay(CleanupDelay);
					action();
				});
			});
		}

		/// <inheritdoc />
		public OpenPresentationFromBase64Result OpenPresentationFromBase64(string pptxPresentationBase64)
		{
			// Null and empty input are rejected before decoding; whitespace-only text reaches the
			// decoder instead.
			if (string.IsNullOrEmpty(pptxPresentationBase64))
			{
				throw new InvalidArgumentPrimitiveException("The base64 presentation content cannot be empty.");
			}

			byte[] presentationBytes;

			try
			{
				presentationBytes = Convert.FromBase64String(pptxPresentationBase64);
			}
			catch (FormatException e)
			{
				// Only the decoder's message is kept, so callers see an invalid-argument error
				// rather than a FormatException.
				throw new InvalidArgumentPrimitiveException($"Invalid base64 string: {e.Message}");
			}

			// The "N" format gives 32 hex digits with no dashes, so concurrent calls get distinct
			// file names.
			var tempFilePath = Path.Combine(_fileSystem.Path.GetTempPath(), $"{Guid.NewGuid():N}.pptx");
			_fileSystem.File.WriteAllBytes(tempFilePath, presentationBytes);

			try
			{
				var presentation = _applicationWrapper.OpenPresentation(
					tempFilePath,
					MsoTriState.msoFalse,
					MsoTriState.msoTrue,
					MsoTriState.msoTrue);

				return new OpenPresentationFromBase64Result
				{
					OpenPresentationId = OpenPresentationIdHelper.GetOpenPresentationId(presentation),
					FullName = presentation.FullName,
				};
			}
			finally
			{
				// Cleanup is scheduled in a finally block, so the temp file is queued for deletion
				// whether the open succeeds or throws.
				_scheduleCleanup(() =>
				{
					try
					{
						// Delete failures are logged and swallowed because the action runs
						// detached from the caller, and nothing could observe an exception thrown
						// here.
						if (_fileSystem.File.Exists(tempFilePath))
						{
							_fileSystem.File.Delete(tempFilePath);
						}
					}
					catch (Exception e)
					{
						OfficeLogger.Error($"Failed to clean up temp file at '{tempFilePath}'.", e);
					}
				});
			}
		}
	}
}
