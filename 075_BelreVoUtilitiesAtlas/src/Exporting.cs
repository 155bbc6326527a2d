using BelreVo.Interop.DataService;
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace BelreVo.Utilities.Atlas
{
    public class ApplicationExporterException : Exception
    {
        public ApplicationExporterException(string message) : base(message) { }
    }

    /// <summary>
    /// This class encapsulates helper functions and enums to facilitate
    /// the manipulation of files, images and strings for exporting using Response Export.
    /// </summary>
    public static class Exporting
    {
        #region Enumerations
        /// <summary>
        /// Export ?mode= values.
        /// Router will specify these values as part of calling our .exe's
        /// exporting functions.
        /// </summary>
        public enum Mode
        {
            [Description("Export into the active Office (Excel, Word, ...), PDF, etc instance")]
            ActiveInstance = 1,
            [Description("Export into a new Office (Excel, Word, ...), PDF, etc instance")]
            NewInstance = 2,
            [Description("Export into a new file")]
            NewFile = 3,
            // The names the exporters (037) and their callers give the same modes.
            Embed = ActiveInstance,
            Link = NewInstance,
            SaveAs = NewFile,
            // The sidebar's names in Outlook: into the mail being written, or into a new mail.
            MailInline = ActiveInstance,
            MailPopup = NewInstance
        }

        /// <summary>
        /// Export Text ?format= values.
        /// Router will specify these values depending on user configuration.
        /// </summary>
        public enum TextFormat
        {
            [Description("Text format not specified")]
            None = 0,
            [Description("Text formatted as Html")]
            Html,
            [Description("Text formatted as Rtf")]
            Rtf,
            [Description("Text formatted as Plain Text")]
            PlainText,
            HTML = Html
        }
        #endregion

        #region Public Functions
        /// <summary>
        /// Sets the Clipboard to the Image passed in. Executes only for Copy Formats.
        /// </summary>
        /// <param name="image">Image.</param>
        public static bool SetClipboard(Image image)
        {
            try
            {
                Clipboard.SetDataObject(image, true);
                return true;
            }
            catch (Exception)
            {
                try
                {
                    Clipboard.SetDataObject(image, true);
                    return true;
                }
                catch (Exception e2)
                {
                    Log.Error("Failed to add image to Clipboard.", e2);
                    return false;
                }
            }
        }

        /// <summary>
        /// Remove implausible TextFormat characters from user input. (currently just removes NULL)
        /// Ticket 19979416 - Pre-emptively remove implausible Response Export Text-Format characters from user input.
        /// </summary>
        /// <param name="input">User-inputted string that may contain implausible characters.</param>
        /// <returns>Sanitized string to be inserted directly into a Text TypedExportRequest.</returns>
        public static string SanitizeInput(string input) { return input.Replace("\0", ""); }

        /// <summary>
        /// Confirm whether a user-specified Export ?mode is valid.
        /// </summary>
        /// <param name="exportMode">String identifier of the TE mode from the URL. Should match a Mode enum name.</param>
        /// <returns>ExportModeid enum representing the Mode integer constant.</returns>
        public static Mode CheckValidMode(string exportMode)
        {
            Mode mode;
            if (exportMode == null || !Enum.TryParse(exportMode, true, out mode))
            {
                Log.Error("Invalid exportMode: " + exportMode);
                throw new ArgumentException("Invalid exportMode: " + exportMode);
            }
            return mode;
        }

        /// <summary>
        /// Confirm whether a user-specified Export ?format is valid.
        /// </summary>
        /// <param name="formatToValidate">String identifier of the Format from the URL. Should match a TextFormat enum name.</param>
        /// <returns>TextFormat enum representing the user's preferred formatting, if any.</returns>
        public static TextFormat CheckValidFormat(string formatToValidate)
        {
            TextFormat formatFromUrl;
            return formatToValidate != null && Enum.TryParse(formatToValidate, true, out formatFromUrl) ? formatFromUrl : TextFormat.None;
        }

        /// <summary>Returns a path under system temp where an exported item can be saved.</summary>
        /// <param name="tag">The friendly name for the application requesting the directory, i.e. Excel.</param>
        /// <param name="fileExtension">Not a required parameter, but is useful for applications that require filename identifiers.</param>
        public static string GetTemporaryFilePath(string tag, string fileExtension = "")
        {
            string pathOutput;
            do
            {
                pathOutput = Path.GetTempPath() + Guid.NewGuid() + "-" + tag;

                if (!string.IsNullOrEmpty(fileExtension))
                {
                    pathOutput += ("." + fileExtension);
                }
            } while (File.Exists(pathOutput));
            return pathOutput;
        }

        /// <summary>Attempts to delete a temporary exported file. Use this to clean up ExportRequest items.</summary>
        /// <param name="filePath">Full path of the file to delete.</param>
        /// <returns>True if successful, False otherwise.</returns>
        public static bool DeleteTempFile(string filePath)
        {
            try
            {
                File.Delete(filePath);
                return true;
            }
            catch (Exception ex)
            {
                Log.Info("DeleteTempFile failed for: " + filePath, ex);
                return false;
            }
        }

        /// <summary>Attempts to delete a temporary exported folder and its contents. Use this to clean up ExportRequest items.</summary>
        /// <param name="folderPath">Full path of the folder to delete.</param>
        /// <returns>True if successful, False otherwise.</returns>
        public static bool DeleteTempFolder(string folderPath)
        {
            try
            {
                // Disallow this function from deleting non-Temporary File folders, to prevent potentially disastrous problems.
                if (folderPath == null || !folderPath.StartsWith(Path.GetTempPath()))
                {
                    throw new ArgumentException("Wrong folder path.");
                }

                Directory.Delete(folderPath, true);
                return true;
            }
            catch (Exception ex)
            {
                Log.Error("DeleteTempFolder failed for: " + folderPath, ex);
                return false;
            }
        }

        /// <summary>
        /// Save the Base64 string to a disk as a image
        /// </summary>
        /// <param name="base64Image"></param>
        /// <param name="fullFileName"></param>
        /// <returns></returns>
        public static bool SaveImageToDisk(string base64Image, string fullFileName)
        {
            try
            {
                var bytes = Convert.FromBase64String(base64Image);

                using (var ms = new MemoryStream(bytes, 0, bytes.Length))
                {
                    Image image = Image.FromStream(ms);
                    image.Save(fullFileName);
                }

                return true;
            }
            catch (Exception e)
            {
                Log.Error("Failed to save image to disk at " + fullFileName, e);
                return false;
            }
        }
        #endregion
    }
}
