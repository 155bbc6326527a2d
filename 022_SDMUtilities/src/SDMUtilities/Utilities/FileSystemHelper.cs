/*
 * Shows a file-open dialog whose first filter lists every extension in SupportedFileExtensions,
 * and returns the chosen path.
 */
using Microsoft.Win32;
using SDMUtilities.Models;
using System;
using System.Text;
using System.Windows;

namespace SDMUtilities.Utilities
{
    public class FileSystemHelper
    {
        /// <summary>
        /// The dialog result is not checked, and the returned FileName is an empty string when the
        /// user cancels.
        /// </summary>
        public static string ChooseHtmlPdfFile(Window parent = null)
        {
            var openFileDialog = new OpenFileDialog();
            // Only allow supported file types
            openFileDialog.Filter = $"Supported Files ({GetSupportedFilesText()})|{GetSupportedFilesText()}|PDF Files (*.pdf)|*.pdf|HTML Files|*.html;*.htm|All Files (*.*)|*.*";
            if (parent == null)
            {
                openFileDialog.ShowDialog();
            }
            else
            {
                //Specify the owner of the model dialog so that dialog will block that window (in this case, the main window).
                openFileDialog.ShowDialog(parent);
            }

            return openFileDialog.FileName;
        }

        /// <summary>
        /// Builds the pattern list from the enum names in lower case, so values named Abc and Xyz
        /// give "*.abc;*.xyz". Shortening by one character drops the trailing semicolon, and an
        /// empty enum gives an empty string.
        /// </summary>
        private static string GetSupportedFilesText()
        {
            StringBuilder stringBuilder = new StringBuilder();

            foreach (var enumValue in Enum.GetValues(typeof(SupportedFileExtensions)))
            {
                stringBuilder.AppendFormat("*.{0};", enumValue.ToString().ToLower());
            }

            if (stringBuilder.Length > 0)
            {
                stringBuilder.Length--;
            }

            return stringBuilder.ToString();
        }
    }
}
