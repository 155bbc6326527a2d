using System;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.Application;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// Response passed to a callback from a open/save dialog.
    /// </summary>
    /// <remarks> This class is highly depedent on FilePathInfo.
    /// </remarks>
    internal class HtmlFileDialogResponse : IFileDialogResponse
    {
        /// <summary>
        /// Exception thrown when parsing file path info.
        /// </summary>
        public class HtmlFileDialogResponseParseException : Exception
        {
            public HtmlFileDialogResponseParseException(string message) : base(message) { }
        }
        #region Properties

        /// <summary>
        /// Use the document as the first thing that this form will display.
        /// </summary>
        public bool UseDocumentAsDefault { get; }

        /// <summary>
        /// The path selected by the user.
        /// </summary>
        public FilePathInfo FilePath { get; }

        /// <summary>
        /// Description of the file as chosen by user/file type callback.
        /// </summary>
        public string FileDescription { get; }

        /// <summary>
        /// The status of the response.
        /// </summary>
        public IcsServiceStatus Status { get; }

        /// <summary>
        /// If an exception occurred during the file dialog process then there will be a
        /// related exception listed here.
        /// </summary>
        public Exception Exception { get; }

        /// <summary>
        /// An error message if available.
        /// </summary>
        public string Message { get; }

        #endregion //Properties

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="HtmlFileDialogResponse"/> class.
        /// </summary>
        /// <param name="filePath">path of the file (with file protocol) </param>
        /// <param name="useDocumentAsDefault">Use the document as the first thing that this form will display.</param>
        /// <param name="fileDescription">Description of the file as chosen by user/file type callback.</param>
        public HtmlFileDialogResponse(string filePath, bool useDocumentAsDefault, string fileDescription)
        {
            // Unparseable input produces an error response rather than an exception.
            FilePathInfo filePathInfo;
            var parsedSuccess = GuiPath.TryParseFilePathInfo(filePath, GuiPathStyle.NoSignature, out filePathInfo);

            // On parse failure the path is FilePathInfo.Empty, so consumers should check Status
            // before using FilePath.
            this.FilePath = parsedSuccess ? filePathInfo : FilePathInfo.Empty;
            // The default-document flag is forced false when the path could not be parsed.
            this.UseDocumentAsDefault = parsedSuccess && useDocumentAsDefault;
            this.Status = parsedSuccess ? IcsServiceStatus.Success : IcsServiceStatus.Failure;
            // The exception is created but not thrown; it only carries the localized parse error
            // so Message and Exception agree.
            this.Exception = parsedSuccess ? null : new HtmlFileDialogResponseParseException(IcsApplicationStrings.LoadDocumentFromHTMLDialogParseError);
            this.Message = parsedSuccess ? String.Empty : Exception.Message;
            // The description is kept even when parsing failed.
            this.FileDescription = fileDescription;
        }

        /// <summary>
        /// For failures raised elsewhere in the dialog flow; the caller supplies both the exception
        /// and the message, and either may be null.
        /// </summary>
        public HtmlFileDialogResponse(Exception ex, string message)
        {
            this.FilePath = FilePathInfo.Empty;
            this.UseDocumentAsDefault = false;
            this.Status = IcsServiceStatus.Failure;
            this.Exception = ex;
            this.Message = message;
            this.FileDescription = string.Empty;
         }

        /// <summary>
        /// Creates the canceled response.
        /// </summary>
        /// <returns>The canceled response</returns>
        public static HtmlFileDialogResponse CreateCanceledResponse()
        {
            return new HtmlFileDialogResponse();
        }

        /// <summary>
        /// Private so a cancelled response is only made via CreateCanceledResponse; it carries no
        /// error and an empty path.
        /// </summary>
        private HtmlFileDialogResponse()
        {
            this.FilePath = FilePathInfo.Empty;
            this.UseDocumentAsDefault = false;
            this.Status = IcsServiceStatus.Cancel;
            this.Exception = null;
            this.Message = string.Empty;
            this.FileDescription = string.Empty;
        }
        #endregion //Constructors
    }
}
