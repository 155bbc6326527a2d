using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Provides functionality for writing files to disk. The primary method is WriteFileAsync, which handles asynchronous file writing operations.
    /// </summary>
    public interface IFileWriter
    {
        /// <summary>
        /// Writes a file to the specified destination path using the provided stream, using async methods to await the result.
        /// </summary>
        Task WriteFileAsync(string destinationPath, Stream originStream, FileMode mode = FileMode.Create, CancellationToken cancellationToken = default);

        /// <summary>
        /// Same as the Stream overload, but takes the content already in memory as a byte array.
        /// </summary>
        Task WriteFileAsync(string destinationPath, byte[] fileData, FileMode mode = FileMode.Create, CancellationToken cancellationToken = default);
    }
}
