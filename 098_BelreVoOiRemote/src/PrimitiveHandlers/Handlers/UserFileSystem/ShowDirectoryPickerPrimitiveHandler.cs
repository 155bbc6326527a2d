using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.UserFileSystem;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.UserFileSystem
{
    /// <remarks>
    /// Use the GenerateUserFileSystemPrimitiveHandlerFactory class to create primitive handlers that are related to the user file system.
    /// </remarks>
    public class ShowDirectoryPickerPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IShowDirectoryPickerPrimitiveService _directoryPicker;

        public string Name { get; } = "userFileSystem.showDirectoryPicker";

        public ShowDirectoryPickerPrimitiveHandler(IShowDirectoryPickerPrimitiveService directoryPicker)
        {
            _directoryPicker = directoryPicker ?? throw new ArgumentNullException(nameof(directoryPicker));
        }

        /// <summary>
        /// Options may be omitted, so callers can invoke the primitive with no arguments.
        /// </summary>
        public ShowDirectoryPickerPrimitiveResult Invoke(ShowDirectoryPickerPrimitiveOptions options = null)
        {
            // A null options object becomes defaults with StartIn and Title both null, which
            // leaves the choice of starting directory to the service.
            return _directoryPicker.ShowDirectoryPicker(options ?? new ShowDirectoryPickerPrimitiveOptions());
        }
    }

    public class ShowDirectoryPickerPrimitiveOptions {
        /// <summary>
        /// The Windows directory to start directory path in. Null results in the directory from last visit being
        /// used or restricted directories for restricted contexts.
        /// </summary>
        public string StartIn { get; set; }
        
        /// <summary>
        /// This will be the lead in text before windows explorer listing directories.
        /// </summary>
        public string Title { get; set; }
    }

    public class ShowDirectoryPickerPrimitiveResult{
        public bool Canceled { get; set; }
        
        /// <summary>
        /// When canceled is false, contains the filesystem data.
        /// When canceled is true, set to null.
        /// </summary>
        public ShowDirectoryPickerPrimitiveResultData Data { get; set; }
    }

    public class ShowDirectoryPickerPrimitiveResultData
    {
        /// <summary>
        /// The windows path of the selected directory
        /// </summary>
        public string Path { get; set; }
    }
}
