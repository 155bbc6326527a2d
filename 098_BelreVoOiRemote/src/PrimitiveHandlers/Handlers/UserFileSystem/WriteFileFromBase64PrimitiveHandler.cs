using System;
using System.IO;
using System.Threading.Tasks;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Atlas;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.UserFileSystem
{
    /// <remarks>
    /// Use the GenerateUserFileSystemPrimitiveHandlerFactory class to create primitive handlers that are related to the user file system.
    /// </remarks>
    public class WriteFileOptions
    {
        /// <summary>
        /// An integer matching values from System.IO.FileMode, defaults to FileMode.Create (2)
        /// </summary>
        public int Mode { get; set; } = (int) FileMode.Create;
    }
    
    public class WriteFileFromBase64PrimitiveHandler : IPrimitiveHandler
    {
        private readonly IFileWriter _fileWriter;
        private readonly IPathDependentExceptionConverter _pathDependentExceptionConverter;

        internal WriteFileFromBase64PrimitiveHandler(
            IFileWriter fileWriter,
            IPathDependentExceptionConverter pathDependentExceptionConverter)
        {
            _fileWriter = fileWriter ?? throw new ArgumentNullException(nameof(fileWriter));
            _pathDependentExceptionConverter = pathDependentExceptionConverter ?? throw new ArgumentNullException(nameof(pathDependentExceptionConverter));
        }

        public string Name
        {
            get { return "userFileSystem.writeFileFromBase64"; }
        }

        /// <summary>
        /// Invokes the operation of writing the given base64 content to a file at the destination path.
        /// </summary>
        /// <returns>Returns a task that can be awaited on to know when the file is written.</returns>
        public async Task<object> InvokeAsync(string destinationPath, string base64File, WriteFileOptions options = null)
        {
            // These checks throw the primitive exception type, so the caller receives the
            // InvalidArgument error code rather than a plain ArgumentNullException.
            if (destinationPath == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(destinationPath));
            }
            
            if (base64File == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(base64File));
            }

            options = options ?? new WriteFileOptions();
            
            // Decoding runs before the path handler, so malformed base64 raises FormatException
            // outside the path-dependent conversion and before any file is touched.
            var fileBytes = Convert.FromBase64String(base64File);
            
            // Only exceptions raised while writing go through the converter, which also receives
            // the destination path. The mode integer is cast as given. Omitting options gives
            // FileMode.Create, which replaces an existing file.
            await _pathDependentExceptionConverter.HandleAsync(destinationPath, async () =>
                await _fileWriter.WriteFileAsync(destinationPath, fileBytes, (FileMode) options.Mode)
            );

            // The task carries no value. Its completion is the only signal that the write
            // finished.
            return null;
        }
    }
}
