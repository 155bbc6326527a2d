/*
 * Provides the two handlers that reach the user's file system. One writes base64 content to a
 * file; the other shows a directory picker through the Office application's file dialog.
 */
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.UserFileSystem;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.UserFileSystem;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Converters;
using BelreVo.OiRemote.PrimitiveHandlers.Services.UserFileSystem;
using BelreVo.Utilities.Atlas;
using System.Collections.Generic;
using System.IO.Abstractions;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories.UserFileSystem
{
    /// <summary>
    /// User filesystem primitive handlers factory.
    /// </summary>
    internal class UserFileSystemPrimitiveHandlersFactory : IUserFileSystemPrimitiveHandlersFactory
    {
        /// <summary>
        /// Kept as an untyped object and stored without a null check; it is only passed on to
        /// OfficeFileDialogFactory.
        /// </summary>
        private readonly object _officeApp;

        public UserFileSystemPrimitiveHandlersFactory(object officeApp)
        {
            _officeApp = officeApp;
        }

        /// <summary>
        /// Create user filesystem primitive handlers.
        /// </summary>
        /// <returns>IEnumerable of IPrimitiveHandler</returns>
        public IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers()
        {
            // One FileSystem instance per call is shared by the file writer and the exception
            // converter, so both work through the same file-system abstraction.
            var fileSystem = new FileSystem();

            return new List<IPrimitiveHandler>
            {
                new WriteFileFromBase64PrimitiveHandler(
                    new FileWriter(fileSystem), new PathDependentExceptionConverter(fileSystem)),
                new ShowDirectoryPickerPrimitiveHandler(
                    new ShowDirectoryPickerPrimitiveService(new OfficeFileDialogFactory(_officeApp))),
            };
        }
    }
}
