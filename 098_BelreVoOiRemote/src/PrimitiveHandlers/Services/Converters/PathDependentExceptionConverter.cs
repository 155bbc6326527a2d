/*
 * Runs an asynchronous operation on a path and, when it fails with UnauthorizedAccessException and
 * that path exists as a directory, rethrows a PrimitivesException with code IsADirectory that
 * wraps the original; any other failure propagates unchanged.
 */
using System;
using System.IO.Abstractions;
using System.Threading.Tasks;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Converters
{
	/// <summary>
	/// Wraps an operation that resolves a user-supplied path and converts the
	/// raw OS exception into operation-specific error codes.
	/// </summary>
	public class PathDependentExceptionConverter(IFileSystem fileSystem) : IPathDependentExceptionConverter
	{
		private readonly IFileSystem _fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));

		/// <inheritdoc />
		public async Task HandleAsync(string path, Func<Task> action)
		{
			// The directory check runs inside an exception filter, so when it returns false the
			// original UnauthorizedAccessException is not caught and reaches the error-code
			// converter as PermissionDenied.
			try
			{
				await action();
			}
			catch (UnauthorizedAccessException e) when (TryDirectoryExists(path))
			{
				throw new PrimitivesException("IsADirectory", e);
			}
		}

		private bool TryDirectoryExists(string path)
		{
			try
			{
				return _fileSystem.Directory.Exists(path);
			}
			catch (Exception e)
			{
				OfficeLogger.Warn($"Failed to determine that the directory '{path}' exists.", e);
				// A failed check counts as "not a directory", so the filter itself never throws.
				return false;
			}
		}
	}
}
