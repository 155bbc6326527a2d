/*
 * Writes a stream or byte array to a path through an IFileSystem, the real file system when none
 * is given, creating the parent directory first if it is missing. The byte overload wraps the
 * array in a MemoryStream and reuses the stream overload.
 */
using System;
using System.IO;
using System.IO.Abstractions;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Utilities.Atlas
{
	public class FileWriter : IFileWriter
	{
		private readonly IFileSystem _fileSystem;

		public FileWriter(IFileSystem fileSystem = null)
		{
			_fileSystem = fileSystem ?? new FileSystem();
		}

		public async Task WriteFileAsync(string destinationPath, Stream originStream, FileMode mode = FileMode.Create, CancellationToken cancellationToken = default)
		{
			if (destinationPath == null)
			{
				throw new ArgumentNullException(nameof(destinationPath));
			}

			if (originStream == null)
			{
				throw new ArgumentNullException(nameof(originStream));
			}

			// A bare name such as "a.txt" has no directory part, so nothing is created and the
			// file goes to the current directory.
			EnsureDirectoryExists(destinationPath);

			using (var fileStream = _fileSystem.FileStream.New(destinationPath, mode))
			{
				// Copies from the stream's current position with an 81920-byte buffer; the default
				// Create mode overwrites an existing file.
				await originStream.CopyToAsync(fileStream, 81920, cancellationToken);
			}
		}

		public async Task WriteFileAsync(string destinationPath, Byte[] fileData, FileMode mode = FileMode.Create, CancellationToken cancellationToken = default)
		{
			if (destinationPath == null)
			{
				throw new ArgumentNullException(nameof(destinationPath));
			}

			if (fileData == null)
			{
				throw new ArgumentNullException(nameof(fileData));
			}

			using (var memoryStream = new MemoryStream(fileData))
			{
				await WriteFileAsync(destinationPath, memoryStream, mode, cancellationToken);
			}
		}

		private void EnsureDirectoryExists(string path)
		{
			var directory = Path.GetDirectoryName(path);

			if (!string.IsNullOrEmpty(directory) && !_fileSystem.Directory.Exists(directory))
			{
				_fileSystem.Directory.CreateDirectory(directory);
			}
		}
	}
}
