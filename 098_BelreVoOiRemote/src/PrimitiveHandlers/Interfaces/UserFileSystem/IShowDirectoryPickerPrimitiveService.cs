using BelreVo.OiRemote.PrimitiveHandlers.Handlers.UserFileSystem;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.UserFileSystem
{
    /// <summary>
    /// Displays a file explorer dialog that allows the user to pick a directory.
    /// </summary>
    public interface IShowDirectoryPickerPrimitiveService
    {
        /// <summary>
        /// Displays the directory selection dialog.
        /// </summary>
        /// <param name="options">the options for customizing behavior of the directory picker</param>
        /// <returns>Returns the path (folder name only) to the selected directory; <c>undefined</c> if no directory was selected</returns>
        /// <remarks>
        /// This method Returns the path in the result's path value of the selected directory.
        /// If the user cancels the operation, or no folder is selected, an undefined value is returned.
        /// </remarks>
        ShowDirectoryPickerPrimitiveResult ShowDirectoryPicker(ShowDirectoryPickerPrimitiveOptions options);
    }
}
