using System.Linq;
using Microsoft.Win32;

namespace DMUtilities.StorageManager
{
    /// <summary>
    /// Helper for generation file name and save it.
    /// </summary>
    public class FileNameHelper
    {
        /// <summary>
        /// Shows a save file dialog and returns the chosen path.
        /// </summary>
        /// <param name="dialogInfo">The file dialog parameters.</param>
        /// <returns>The chosen path, or an empty string if the dialog was cancelled.</returns>
        // ReSharper disable once InconsistentNaming
        // ReSharper disable StringIndexOfIsCultureSpecific.1
        public static string GetSaveFileName(SaveDialogInfo dialogInfo)
        {
            // This mutates dialogInfo, changing the caller's filter and extension. Filters written
            // with '\0' separators are converted to '|'.
            string filter = dialogInfo.Filter;
            if (filter.Contains("\0"))
            {
                dialogInfo.Filter = filter.Replace('\0', '|');
            }

            string extension = dialogInfo.Extension;
            // For example, "xml" becomes ".xml". A null Filter or Extension throws here.
            if (!extension.StartsWith("."))
            {
                dialogInfo.Extension = "." + extension;
            }

            var dialog = new SaveFileDialog();                
            dialog.Initialize(dialogInfo);

            // A cancelled or closed dialog returns false, which gives an empty string.
            return dialog.ShowDialog().Value ? dialog.FileName : string.Empty;
        }
    }
}
