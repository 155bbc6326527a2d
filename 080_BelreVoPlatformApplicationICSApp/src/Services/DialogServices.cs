namespace BelreVo.Platform.Application.ICS.Application.Services
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.ComponentModel.Composition;
    using System.Diagnostics;
    using System.Diagnostics.Contracts;
    using System.Drawing;
    using System.Linq;
    using System.Printing;
    using System.Windows;
    using System.Windows.Forms;
    using System.Windows.Media;
    using BelreVo.Platform.Dialogs;
    using BelreVo.Platform.Presentation;
    using BelreVo.Platform.Application.ICS.Application.BatchingDialog;
    using BelreVo.Platform.Application.ICS.Application.ChartTypeOptions;
    using BelreVo.Platform.Application.ICS.Application.Dialogs;
    using BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions;
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Application.Services.FileDialog;
    using BelreVo.Platform.Application.ICS.Model.EaTransformation;
    using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Core.Logging;
    using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
    using BelreVo.Platform.Application.ICS.Core.Registry;
    using BelreVo.Platform.Application.ICS.Core.Services;
    using BelreVo.Platform.Application.ICS.Batching;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.IO;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using BelreVo.Platform.Application.ICS.Model.Services;
    using BelreVo.Platform.Application.ICS.Printing;
    using BelreVo.Platform.Application.ICS.Service;
    using Logging;
    using log4net;
    using Newtonsoft.Json;
    using LoggingConstants = BelreVo.Platform.Application.ICS.Application.Logging.LoggingConstants;
    using BelreVo.Platform.Application.ICS.Application.Dialogs.SizeSelection;

    /// <summary>
    /// Implementation of IDialogService
    /// </summary>
    /// <remarks>
    /// The returned objects of the methods must be disposed by the caller.
    /// </remarks>
    [Export(typeof(IDialogServices))]
    [Export(typeof(IErrorNotifier))]
    [PartCreationPolicy(CreationPolicy.Any)]
    public class DialogServices : IDialogServices, IErrorNotifier
    {
        /// <summary>
        /// Format template for the single argument sent to the web file dialog: {0} is the action
        /// ("open" or "save") and {1} is the file extension. Literal braces of the JSON object are
        /// doubled so String.Format keeps them, for example MODE "open" and EXTENSION "xyz" give
        /// {"MODE" : "open", "EXTENSION" : "xyz", ...}.
        /// </summary>
        private const string FILE_DIALOG_ARGUMENTS = "{{\"MODE\" : \"{0}\", \"EXTENSION\" : \"{1}\", \"ROOTDIRS\" : \"f,p,c,sc\", \"REMAP\" : \"/public/cc/ics_charts/\"}}";

        private const string SuppressDialogFormat = "SuppressDialog_{0}";

        private static readonly ILog Log = LogManager.GetLogger(typeof(DialogServices));

        private IApplicationWindow _applicationWindow;
        private IServiceProvider _services;

        /// <summary>
        /// OPEN = "open", SAVE = save. The DialogResults are deserialized. If the action is "open", the first element is the path to 
        /// open. If the action is "save", the elements are {0} as the directory path, {1} as the file name, {2} as the path to the docs folder,
        /// {3} as the extension.
        /// </summary>
        private enum HtmlFileDialogAction
        {
            [Description("open")]
            OPEN,
            [Description("save")]
            SAVE
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="applicationWindow">The application window that owns the dialogs</param>
        [ImportingConstructor]
        public DialogServices(IApplicationWindow applicationWindow, [UIServices] IServiceProvider services)
        {
            this._applicationWindow = applicationWindow;
            this._services = services;
        }

        /// <summary>
        /// Launches an open dialog and retrieves the result
        /// </summary>
        /// <param name="fileType">The file type to open</param>
        /// <returns>The result of the dialog</returns>
        public IFileDialogResponse LaunchOpenDialog(FileType fileType)
        {
           
            // The registry setting chooses between the web file dialog and the run app dialog, and
            // is read on every call.
            if (RegistryAccessor.Instance.UseWebFileDialog)
            {
                return LaunchHtmlFileDialog(fileType, HtmlFileDialogAction.OPEN);
            }
            return this.LaunchRunAppOpenDialog(fileType);
        }

        private IFileDialogResponse LaunchHtmlFileDialog(FileType fileType, HtmlFileDialogAction dialogAction)
        {
            IFileDialogResponse response;

            using (HtmlDialog htmlDialog = new HtmlDialog())
            {
                try
                {
                    // Every FileType passed here needs an HtmlFileDialogFileSignature attribute to
                    // supply the extension for the argument string.
                    string fileExtension = fileType.GetAttribute<HtmlFileDialogFileSignature>().FileExtension;
                    string actionString = dialogAction.GetDescription();
                    htmlDialog.Service = "file-dialogs";
                    htmlDialog.Url = "";

                    htmlDialog.Arguments = new[] { String.Format(FILE_DIALOG_ARGUMENTS, actionString, fileExtension) };

                    htmlDialog.ShowModal();
                    string[] dialogResult = htmlDialog.DialogResults;

                    // A null or empty result array means the user closed the dialog without
                    // choosing, so it is reported as a cancel rather than an error.
                    if (dialogResult != null && dialogResult.Any())
                    {
                        string name = String.Empty;

                        if (dialogResult.Length > 3)
                        {
                            // A fourth result element is parsed as JSON, and the description of
                            // its first entry becomes the name handed to the response. With three
                            // or fewer elements the name stays empty.
                            dynamic dialogResultsJObject = JsonConvert.DeserializeObject(dialogResult[3]);

                            // The null-conditional and coalescing operators keep a missing first
                            // entry or missing description from failing here, so the name falls
                            // back to an empty string.
                            name = dialogResultsJObject[0]?.description ?? String.Empty;
                        }

                        // For open the first result element is the path. For save the directory in
                        // the first element is joined with the file name in the second, with the
                        // GUI path separator.
                        string path = dialogAction == HtmlFileDialogAction.SAVE && dialogResult.Length > 1
                            ? dialogResult[0].TrimEnd(GuiPath.DirectorySeparatorChar) + GuiPath.DirectorySeparatorChar + dialogResult[1]
                            : dialogResult[0];
                        response = new HtmlFileDialogResponse(path, false, name);
                    }
                    else
                    {
                        response = HtmlFileDialogResponse.CreateCanceledResponse();
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in building the arguments, showing the dialog or parsing the
                    // result becomes an error response carrying the exception. The open-error
                    // string is used even when the action is SAVE.
                    response = new HtmlFileDialogResponse(ex, IcsApplicationStrings.LaunchingHTMLFileDialogForOpenError);
                }
            }

            return response;
        }

        /// <summary>
        /// Launches the economic information dialog
        /// </summary>
        /// <param name="seriesFql">FQL for series</param>
        /// <param name="ticker">Ticker for series</param>
        public void LaunchEconInfoDialog(string seriesFql, string ticker)
        {
            Contract.Requires(seriesFql != null);

            using (HtmlDialog htmlDialog = new HtmlDialog())
            {
                htmlDialog.Service = "interactive-charting-dialogs";
                htmlDialog.Url = "econ-infobox.html";

                htmlDialog.Arguments = new[] { seriesFql, ticker };

                try
                {
                    htmlDialog.ShowModal();
                }
                catch { }
            }
        }

        /// <summary>
        /// Launches the transformations dialog
        /// </summary>
        /// <param name="transformation">Transformation to launch</param>
        /// <param name="blob">JSON object to pass to the dialog</param>
        /// <returns>The result of the transformation dialog.</returns>
        public EaTransformationDialogResponse LaunchTransformationsDialog(RightClickTransformation transformation, EaTransformationDialogJsonObject blob)
        {
            Contract.Requires(transformation != null);
            Contract.Requires(blob != null);

            EaTransformationDialogResponse response;
            using (HtmlDialog htmlDialog = new HtmlDialog())
            {
                try
                {
                    htmlDialog.Service = "interactive-charting-dialogs";
                    htmlDialog.Url = transformation.DialogUrl ?? "";
                    htmlDialog.Arguments = new[] { JsonConvert.SerializeObject(blob) };
                    htmlDialog.ShowModal();

                    var transformationResult = htmlDialog.DialogResult;
                    // An empty-string result means cancel. Anything else must be JSON for a
                    // sequence of EaTransformationSeries, and a parse failure falls into the catch
                    // below as a failed response.
                    response = transformationResult == ""
                        ? EaTransformationDialogResponse.CancelledTransformationDialogResponse()
                        : new EaTransformationDialogResponse(
                            JsonConvert
                                .DeserializeObject<IEnumerable<EaTransformationSeries>>(transformationResult));
                }
                catch
                {
                    response = EaTransformationDialogResponse.FailedTransformationDialogResponse();
                }
            }

            return response;
        }

        /// <summary>
        /// Launches the Open dialog in the run app
        /// </summary>
        /// <param name="fileType">The file type to open</param>
        /// <returns>The response of the service call</returns>
        private IFileDialogResponse LaunchRunAppOpenDialog(FileType fileType)
        {
            LaunchOpenDialogRequest request = new LaunchOpenDialogRequest(fileType);
            DialogServiceProtocol<LaunchOpenDialogResponse> protocol = new DialogServiceProtocol<LaunchOpenDialogResponse>(this._applicationWindow);
            return protocol.Execute(request);
        }

        /// <summary>
        /// Launches the series lookup
        /// </summary>
        /// <param name="adapter">Uniquely represents a series in Datafetcher</param>
        /// <returns>The result of the lookup</returns>
        public RunSeriesLookupResponse LaunchSeriesLookUpDialog(ICS_Adapter adapter)
        {
            Contract.Requires(adapter != null);

            RunSeriesLookupResponse response;
            // The registry setting chooses between the newer web series lookup and the run app
            // lookup, and is read on each call.
            if (RegistryAccessor.Instance.UseSL2Dialog)
            {
                response = this.LaunchSL2Dialog(adapter);
            }
            else
            {
                response = this.LaunchRunAppSeriesLookUpDialog(adapter);
            }

            return response;
        }

        /// <summary>
        /// Launches the series look up dialog in the run app
        /// </summary>
        /// <param name="adapter">Adapter for the series</param>
        /// <returns>The response of the service call</returns>
        private RunSeriesLookupResponse LaunchRunAppSeriesLookUpDialog(ICS_Adapter adapter)
        {
            RunSeriesLookupRequest request = new RunSeriesLookupRequest(adapter.ToJson());
            DialogServiceProtocol<RunSeriesLookupResponse> protocol = new DialogServiceProtocol<RunSeriesLookupResponse>(this._applicationWindow);
            return protocol.Execute(request);
        }

        /// <summary>
        /// Launches series lookup 2 dialog
        /// </summary>
        /// <param name="adapter">Adapter for the series</param>
        /// <returns>The response of the lookup</returns>
        private RunSeriesLookupResponse LaunchSL2Dialog(ICS_Adapter adapter)
        {
            RunSeriesLookupResponse response;

            using (HtmlDialog HtmlDialog = new HtmlDialog())
            {
                try
                {
                    HtmlDialog.Service = "series-lookup";
                    HtmlDialog.Url = "ic";
                    HtmlDialog.Arguments = new[] { adapter.ToJson() };

                    HtmlDialog.ShowModal();
                    // The first result, or an empty string when there are none, and an empty
                    // string counts as cancel.
                    string value = HtmlDialog.DialogResults.FirstOrDefault(string.Empty);
                    response = value == string.Empty ? RunSeriesLookupResponse.CancelledSeriesLookupResponse() : new RunSeriesLookupResponse { Value = value };
                }
                catch
                {
                    response = RunSeriesLookupResponse.FailedSeriesLookupResponse();
                }
            }

            return response;
        }

        /// <summary>
        /// Launches the Save As dialog
        /// </summary>
        /// <param name="fileType">The file type to save as</param>
        /// <param name="docInfo">The DocumentInfo of the document</param>
        /// <returns>The result of the dialog</returns>
        public IFileDialogResponse LaunchSaveAsDialog(FileType fileType, DocumentInfo docInfo)
        {
            Contract.Requires(docInfo != null);
            if (RegistryAccessor.Instance.UseWebFileDialog)
            {
                return LaunchHtmlFileDialog(fileType, HtmlFileDialogAction.SAVE);
            }
            else
            {
                return LaunchRunAppSaveDialog(fileType, docInfo);
            }
        }

        private IFileDialogResponse LaunchRunAppSaveDialog(FileType fileType, DocumentInfo docInfo)
        {
            LaunchSaveAsDialogRequest request = new LaunchSaveAsDialogRequest(fileType)
            {
                FileDescription = docInfo.Description,
                FilePath = docInfo.GuiFilePathInfo
            };

            DialogServiceProtocol<LaunchSaveAsDialogResponse> protocol = new DialogServiceProtocol<LaunchSaveAsDialogResponse>(this._applicationWindow);

            return protocol.Execute(request);
        }

        /// <summary>
        /// Launches the Rename dialog
        /// </summary>
        /// <param name="fileType">The file type to rename</param>
        /// <param name="docInfo">The DocumentInfo of the document</param>
        /// <returns>The result of the dialog</returns>
        public IFileDialogResponse LaunchRenameDialog(FileType fileType, DocumentInfo docInfo)
        {
            Contract.Requires(docInfo != null);
            // Rename uses the SAVE action when the web dialog is on, so it looks like a save
            // dialog there.
            if (RegistryAccessor.Instance.UseWebFileDialog)
            {
                return LaunchHtmlFileDialog(fileType, HtmlFileDialogAction.SAVE);
            }
            else
            {
                return LaunchRunAppRenameDialog(fileType, docInfo);
            }
        }

        private IFileDialogResponse LaunchRunAppRenameDialog(FileType fileType, DocumentInfo docInfo)
        {
            LaunchRenameDialogRequest request = new LaunchRenameDialogRequest(fileType)
            {
                FileDescription = docInfo.Description,
                FilePath = docInfo.GuiFilePathInfo
            };

            DialogServiceProtocol<LaunchRenameDialogResponse> protocol = new DialogServiceProtocol<LaunchRenameDialogResponse>(this._applicationWindow);

            return protocol.Execute(request);
        }

        /// <summary>
        /// Launch the file manager
        /// </summary>
        public void LaunchFileManager()
        {
            // The file manager is opened through a custom URI scheme handed to the shell, and
            // nothing is returned.
            Process.Start("syvarel://belrevo/File%20Manager");
        }

        /// <summary>
        /// Prompt user for reloading a Chart Template upon save overwrite in the modal dialog
        /// </summary>
        /// <param name="guiPath">GUI path to the Chart Template</param>
        /// <param name="options">
        ///     If the user opts to reload the file, set the options to reload; otherwise, there are no options to be set
        /// </param>
        /// <returns>True if the user's input has been acquired. Otherwise, false</returns>
        public bool LaunchReloadTemplateDialog(FilePathInfo guiPath, out OpenDocumentOptions options)
        {
            Contract.Requires(guiPath != null);

            // The out parameter is set before any branch, so it is None on every false return.
            options = OpenDocumentOptions.None;
            ReloadTemplateMessageBox reloadBox = new ReloadTemplateMessageBox(guiPath);
            this._applicationWindow.ReparentWindow(reloadBox);
            bool? result = reloadBox.ShowDialog();
            // Only an explicit true from ShowDialog is treated as an answer. Closing the box gives
            // false or null, which returns false with options left as None.
            if (result == true)
            {
                switch (reloadBox.ReturnValue)
                {
                    case ReloadTemplateMessageBox.PromptReloadState.CONTINUE_EDIT:
                        {
                            options = OpenDocumentOptions.None;
                            return true;
                        }

                    case ReloadTemplateMessageBox.PromptReloadState.RELOAD:
                        {
                            options = OpenDocumentOptions.ReloadDirtyDocument;
                            return true;
                        }

                    default:
                        {
                            return false;
                        }
                }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Shows a MessageBox with a given error message. If errorMessage is not null or empty,
        /// the error to display is the errorMessage, otherwise the error to display is error.Message.
        /// </summary>
        /// <param name="path">The DocumentPath to display as the header</param>
        /// <param name="errorMessage">The message to display instead of the exception message</param>
        /// <param name="error">The exception message to display in the MessageBox</param>
        public void LaunchDocumentErrorHandlingDialog(FilePathInfo path, Exception error, string errorMessage = null)
        {
            Contract.Requires(path != null);
            Contract.Requires(error != null);

            string errorMessageToDisplay;
            // Contract.Requires is not enforced at run time without contract rewriting, so null is
            // checked again here explicitly.
            if (error == null)
            {
                throw new ArgumentNullException("error");
            }

            // A non-empty override message wins over the exception text. An empty string counts as
            // no override.
            if (!String.IsNullOrEmpty(errorMessage))
            {
                errorMessageToDisplay = errorMessage;
            }
            else
            {
                errorMessageToDisplay = error.Message;
            }

            Action showDialogAction = () => MessageBoxEx.Show(
                   errorMessageToDisplay,
                   IcsApplicationStrings.InteractiveChartingDefaultDialogTitle,
                   MessageBoxButton.OK,
                   MessageBoxImage.Hand,
                   MessageBoxResult.OK,
                   System.Windows.MessageBoxOptions.None);

            // The box is shown inside TimeDialog so the time it stays on screen is logged together
            // with the text shown.
            TimeDialog(showDialogAction, errorMessageToDisplay);
        }

        /// <summary>
        /// Prompt user for deleting a non-existing Chartlist in the modal dialog
        /// </summary>
        /// <param name="guiPath">GUI path to the Chartlist</param>
        /// <param name="stopPrompt">out param determining whether or not the user wants to stop prompting the user</param>
        /// <returns>If the value is true they are deleting the doc else it is false if to reopen the doc</returns>
        public bool LaunchPromptToDeleteDialog(FilePathInfo guiPath, out bool stopPrompt)
        {
            Contract.Requires(guiPath != null);

            PromptToDeleteChartlistMessageBox promptBox = new PromptToDeleteChartlistMessageBox(guiPath);
            this._applicationWindow.ReparentWindow(promptBox);
            bool? dialogResult = promptBox.ShowDialog();
            // The checkbox state is read even when the box was cancelled, so stopPrompt reflects
            // it whatever the result.
            stopPrompt = promptBox.PromptAgain;
            // A null dialog result counts as false, meaning the document is reopened rather than
            // deleted.
            return dialogResult.GetValueOrDefault();
        }

        /// <summary>
        /// Launch the print dialog
        /// </summary>
        /// <returns>The result of the dialog</returns>
        public PrintJobInfo LaunchPrintDialog()
        {
            // The parameterless print path defaults to landscape pages.
            BatchOptions defaultBatchInfo = new BatchOptions();

            defaultBatchInfo.PageLayout = new PageLayoutInfo
            {
                PageOrientation = PageLayoutInfo.PageOrientationType.Landscape
            };

            return LaunchPrintDialog(defaultBatchInfo);
        }

        /// <summary>
        /// Launch the print dialog
        /// </summary>
        /// <param name="batchInfo">The BatchOptions pertaining to the Print Request</param>
        /// <returns>The result of the dialog</returns>
        public PrintJobInfo LaunchPrintDialog(BatchOptions batchInfo)
        {
            Contract.Requires(batchInfo != null);

            if (null == batchInfo)
            {
                throw new ArgumentNullException("batchInfo");
            }

            System.Printing.PageOrientation pageOrientation;

            // Only Portrait and Landscape map to a print orientation. Any other value throws
            // before the print dialog is shown.
            switch (batchInfo.PageLayout.PageOrientation)
            {
                case PageLayoutInfo.PageOrientationType.Portrait:
                    {
                        pageOrientation = System.Printing.PageOrientation.Portrait;
                        break;
                    }

                case PageLayoutInfo.PageOrientationType.Landscape:
                    {
                        pageOrientation = System.Printing.PageOrientation.Landscape;
                        break;
                    }

                default:
                    {
                        throw new NotImplementedException();
                    }
            }

            PrintJobInfo newPrintJob;
            try
            {
                var printDialog = new System.Windows.Controls.PrintDialog();

                printDialog.PrintTicket.PageOrientation = pageOrientation;
                bool? isPrintConfirmed = printDialog.ShowDialog();

                // Both false and null from ShowDialog mean the user did not confirm, and null is
                // returned with no message shown.
                if (isPrintConfirmed.GetValueOrDefault(false) == false)
                {
                    return null;
                }

                newPrintJob = new PrintJobInfo(batchInfo, printDialog.PrintQueue, printDialog.PrintTicket);
            }
            catch (Exception exception)
            {
                Log.LogException(exception);
                this.LaunchMessageBox(exception.Message, MessageBoxButton.OK, MessageBoxImage.Hand);
                newPrintJob = null;
            }

            return newPrintJob;
        }

        /// <summary>
        /// Opens folder browser dialog
        /// </summary>
        /// <returns>Selected path</returns>
        public string OpenFolderBrowserDialog(string initPath)
        {
            Contract.Requires(initPath != null);

            FolderBrowserDialog folderDialog = new FolderBrowserDialog();
            folderDialog.SelectedPath = initPath;

            // The dialog is owned by the main application window through its native handle, so it
            // stays in front of it.
            if (folderDialog.ShowDialog(NativeWindow.FromHandle(this._applicationWindow.Handle)) == DialogResult.OK)
            {
                return folderDialog.SelectedPath;
            }
            else
            {
                // A cancelled browse returns an empty string, not null.
                return string.Empty;
            }
        }

        /// <summary>
        /// Launches a message box
        /// </summary>
        /// <param name="message">The message to display, must not be null or empty</param>
        /// <param name="button">The button type</param>
        /// <param name="image">The image type</param>
        /// <returns>The result from the launching of the message box</returns>
        public MessageBoxResult LaunchMessageBox(string message, MessageBoxButton button, MessageBoxImage image)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(message));
            // This run-time check only rejects null or empty text, while the contract above also
            // rules out whitespace.
            if (string.IsNullOrEmpty(message))
            {
                Log.CreateExceptionAndThrow<ArgumentException>("message is null or empty", s => new ArgumentException(s));
            }

            Func<MessageBoxResult> showDialogFunc = () =>
                MessageBoxEx.Show(
                    this._applicationWindow.Handle,
                    message,
                    IcsApplicationStrings.InteractiveChartingDefaultDialogTitle,
                    button,
                    image,
                    MessageBoxResult.None,
                    System.Windows.MessageBoxOptions.None);

            // The user's choice is passed back through TimeDialog so the display time is logged
            // while the result still reaches the caller.
            return this.TimeDialog(showDialogFunc, message);
        }

        /// <summary>
        /// Launches an information dialog w/ message
        /// </summary>
        /// <param name="message">The information message to display, must not be null or empty</param>
        public void LaunchInformationDialog(string message)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(message));
            // Only null is rejected at run time here. Unlike LaunchMessageBox this box is not
            // timed.
            if (null == message)
            {
                throw new ArgumentNullException("message");
            }

            MessageBoxEx.Show(
                this._applicationWindow.Handle,
                message,
                IcsApplicationStrings.InteractiveChartingDefaultDialogTitle,
                MessageBoxButton.OK,
                MessageBoxImage.Information,
                MessageBoxResult.OK,
                System.Windows.MessageBoxOptions.None);
        }

        /// <summary>
        /// Launches an information dialog that can be suppressed
        /// </summary>
        /// <param name="message">The error message to display</param>
        /// <param name="dialogId">The id of the dialog used as part of the key in the registry</param>
        public void LaunchSuppressibleInformationDialog(string message, string dialogId)
        {
            Contract.Requires(message != null);
            Contract.Requires(dialogId != null);

            // Check to see if the user has suppressed this dialog
            State state = this._services.GetServiceOrThrow<State>();
            // The key is built per dialog id, for example id "X" gives "SuppressDialog_X", so each
            // dialog's suppression is stored separately.
            string suppressionKey = string.Format(SuppressDialogFormat, dialogId);
            bool shouldSuppress = false;
            // A key that is missing or unreadable counts as not suppressed, so the box is shown
            // the first time.
            if (!state.TryGetBool(suppressionKey, ref shouldSuppress))
            {
                shouldSuppress = false;
            }

            if (shouldSuppress == false)
            {
                SuppressibleMessageBox messageBox = new SuppressibleMessageBox()
                {
                    Message = message
                };
                this._applicationWindow.ReparentWindow(messageBox);
                messageBox.ShowDialog();
                // The checkbox choice is written back every time the box is shown, so unticking it
                // clears an earlier suppression.
                state.SetBool(suppressionKey, messageBox.ShouldSuppress);
            }
        }

        /// <summary>
        /// Launches the font dialog
        /// </summary>
        /// <param name="selectedFont">The currently selected font info, must not be null</param>
        /// <returns>The new selected font info, null if the dialog was cancelled</returns>
        public FontInfo LaunchFontDialog(FontInfo selectedFont)
        {
            Contract.Requires(selectedFont != null);

            FontDialog fontDialog = new FontDialog()
            {
                ShowApply = false,
                ShowColor = false,
                ShowEffects = false,
                ShowHelp = true
            };

            // This null check only matters when contracts are not enforced at run time.
            if (null != selectedFont)
            {
                fontDialog.Font = FontInfo.CreateDrawingFont(selectedFont);
                fontDialog.Color = System.Drawing.Color.FromArgb(selectedFont.Color.A, selectedFont.Color.R, selectedFont.Color.G, selectedFont.Color.B);
            }

            // Any result other than OK, including Cancel, returns null and leaves the caller's
            // font unchanged.
            if (DialogResult.OK != fontDialog.ShowDialog())
            {
                return null;
            }

            Font fontSelection = fontDialog.Font;

            // GDI character set 1 is flagged to the user with an information box, but the chosen
            // font is still returned.
            if (1 == fontSelection.GdiCharSet)
            {
                this.LaunchInformationDialog(IcsApplicationStrings.UnsupportedFontError);
            }

            FontInfo font = FontInfo.CreateFromDrawingFont(fontSelection);
            // The colour is copied channel by channel from the Windows Forms colour to a WPF
            // colour, alpha included.
            font.Color = System.Windows.Media.Color.FromArgb(fontDialog.Color.A, fontDialog.Color.R, fontDialog.Color.G, fontDialog.Color.B);
            return font;
        }

        /// <summary>
        /// Launches the batch options dialog
        /// </summary>
        /// <param name="document">The chartlist document that will be batched</param>
        /// <returns>The view model origininating from BatchDialog.xaml if user clicks OK, otherwise null</returns>
        public BatchingDialogViewModel LaunchBatchOptionsDialog(ChartlistDocument document)
        {
            Contract.Requires(document != null);
            BatchingDialogViewModel viewModel = BatchingDialogViewModel.CreateBatchOptionsDialog(this._services, document);
            var dialog = new DialogShell { DataContext = viewModel };
            this._applicationWindow.ReparentWindow(dialog);
            // The view model is returned only on an explicit OK; false or null give null.
            return dialog.ShowDialog() == true ? viewModel : null;
        }

        /// <summary>
        /// Launches the batch dialog
        /// </summary>
        /// <param name="chart">The current chart, must not be null</param>
        /// <param name="activeChartlistDocument">The current chartlist document, must not be null</param>
        /// <returns>The view model originiating from BatchDialog.xaml if user clicks Ok, otherwise null</returns>
        public BatchingDialogViewModel LaunchBatchJobDialog(ChartProxy chart, ChartlistDocument activeChartlistDocument)
        {
            Contract.Requires(chart != null);
            Contract.Requires(activeChartlistDocument != null);

            BatchingDialogViewModel viewModel = BatchingDialogViewModel.CreateBatchingDialog(this._services, chart, activeChartlistDocument);
            var dialog = new DialogShell { DataContext = viewModel };
            this._applicationWindow.ReparentWindow(dialog);
            return dialog.ShowDialog() == true ? viewModel : null;
        }

        /// <summary>
        /// Launches the chart type options dialog
        /// </summary>
        /// <param name="series">The series to set as, must not be null</param>
        public void LaunchEditSeriesChartTypeOptions(SeriesProxy series)
        {
            Contract.Requires(series != null);

            SeriesChartTypeOptionsViewModel viewModel = new SeriesChartTypeOptionsViewModel(series.ChartTypeBehavior, this._services);

            DialogShell dialogShell = new DialogShell { DataContext = viewModel };
            // This shell is not reparented to the application window, unlike the batch and shell
            // dialogs.
            bool? result = dialogShell.ShowDialog();

            if (result.GetValueOrDefault())
            {
                SeriesBehavior behavior = viewModel.CreateModelObject();
                // The new behaviour is applied through an async call that is not awaited, so this
                // method returns before the update finishes.
                series.SetChartTypeOptionsAsync(behavior);
            }
        }

        /// <summary>
        /// Launches the plot chart type options dialog
        /// </summary>
        /// <param name="plot">The plot to set options for, must not be null</param>
        public void LaunchEditPlotChartTypeOptions(PlotProxy plot)
        {
            Contract.Requires(plot != null);

            PlotChartTypeOptionsViewModel viewModel = new PlotChartTypeOptionsViewModel(plot.ChartTypeBehavior, this._services);

            DialogShell dialogShell = new DialogShell { DataContext = viewModel };
            bool? result = dialogShell.ShowDialog();

            if (result.GetValueOrDefault())
            {
                PlotBehavior behavior = viewModel.CreateModelObject();
                plot.SetChartTypeOptionsAsync(behavior);
            }
        }

        /// <summary>
        /// Launches the chart type options dialog for a chart
        /// </summary>
        /// <param name="chart">The chart to set options for, must not be null</param>
        public void LaunchEditChartTypeOptions(ChartProxy chart)
        {
            Contract.Requires(chart != null);

            GenericChartTypeOptionsViewModel viewModel = new GenericChartTypeOptionsViewModel(chart.ChartTypeBehavior, this._services);

            DialogShell dialogShell = new DialogShell { DataContext = viewModel };
            bool? result = dialogShell.ShowDialog();

            if (result.GetValueOrDefault())
            {
                ChartBehavior behavior = viewModel.CreateModelObject();
                chart.SetChartTypeOptionsAsync(behavior);
            }
        }

        /// <summary>
        /// Updates the chart type options with the given series model object
        /// </summary>
        /// <param name="chartTypeDefCollection">The chart type definition collection to modify, must not be null</param>
        /// <param name="key">The key into the collection to update, must not be null</param>
        /// <param name="plot">The plot proxy to use as a fallback for the ChartTypeBehavior</param>
        public void LaunchEditSpecificPlotsSeriesChartTypeOptionsDefaults(
            ChartTypeDefinitionCollection chartTypeDefCollection,
            string key,
            PlotProxy plot)
        {
            Contract.Requires(chartTypeDefCollection != null);
            Contract.Requires(key != null);
            Contract.Requires(plot != null);

            // The plot number picks the plot-specific definition, and a missing series default
            // falls back to SeriesDefinition.Pure.
            var seriesBehavior = chartTypeDefCollection.GetPlotChartTypeDefinitionOrDefinitionDefault(key, plot.PlotNumber).
                SeriesDefinitionDefault ?? SeriesDefinition.Pure;
            SeriesChartTypeOptionsViewModel viewModel = new SeriesChartTypeOptionsViewModel(seriesBehavior.ChartTypeBehavior, this._services);

            var dialogShell = new DialogShell { DataContext = viewModel };
            bool? result = dialogShell.ShowDialog();

            if (result.GetValueOrDefault())
            {
                SeriesBehavior behavior = viewModel.CreateModelObject();
                plot.UpdateSeriesDefinitionDefault(chartTypeDefCollection, key, behavior);
            }
        }

        /// <summary>
        /// Updates the chart type defaults with the given plot model object
        /// </summary>
        /// <param name="chartTypeDefCollection">The chart type definition collection to modify, must not be null</param>
        /// <param name="key">The key into the category, must not be null</param>
        /// <param name="chart">The chart proxy to use as a fallback for the ChartTypeBehavior</param>
        public void LaunchEditPlotChartTypeOptionsDefaults(
            ChartTypeDefinitionCollection chartTypeDefCollection,
            string key,
            ChartProxy chart)
        {
            Contract.Requires(chartTypeDefCollection != null);
            Contract.Requires(key != null);
            Contract.Requires(chart != null);
            PlotChartTypeOptionsViewModel viewModel = new PlotChartTypeOptionsViewModel(
                chartTypeDefCollection.GetPlotChartTypeDefinitionOrDefinitionDefault(key, -1).ChartTypeBehavior,
                this._services);

            var dialogShell = new DialogShell { DataContext = viewModel };
            bool? result = dialogShell.ShowDialog();

            if (result.GetValueOrDefault())
            {
                PlotBehavior behavior = viewModel.CreateModelObject();
                chart.UpdatePlotChartTypeOptionsDefaultsAsync(chartTypeDefCollection, key, behavior);
            }
        }

        /// <summary>
        /// Updates the chart type options with the given series model object
        /// </summary>
        /// <param name="chartTypeDefCollection">The chart type definition collection to modify, must not be null</param>
        /// <param name="key">The key into the category, must not be null</param>
        /// <param name="chart">The chart proxy to use as a fallback for the ChartTypeBehavior</param>
        public void LaunchEditSeriesChartTypeOptionsDefaults(
            ChartTypeDefinitionCollection chartTypeDefCollection,
            string key,
            ChartProxy chart)
        {
            Contract.Requires(chartTypeDefCollection != null);
            Contract.Requires(key != null);
            Contract.Requires(chart != null);

            var seriesBehaviorPlot = chartTypeDefCollection.GetPlotChartTypeDefinitionOrDefinitionDefault(key, -1);

            // With no series default in the definition, SeriesDefinition.Pure is edited instead.
            var seriesBehavior = seriesBehaviorPlot.SeriesDefinitionDefault ?? SeriesDefinition.Pure;
            SeriesChartTypeOptionsViewModel viewModel = new SeriesChartTypeOptionsViewModel(seriesBehavior.ChartTypeBehavior, this._services);

            var dialogShell = new DialogShell { DataContext = viewModel };
            bool? result = dialogShell.ShowDialog();

            if (result.GetValueOrDefault())
            {
                SeriesBehavior behavior = viewModel.CreateModelObject();
                chart.UpdateSeriesChartTypeOptionsDefaultsAsync(chartTypeDefCollection, key, behavior);
            }
        }

        /// <summary>
        /// Launches the color picker
        /// </summary>
        /// <param name="outColor">out param color</param>
        public bool LaunchColorPicker(ref System.Windows.Media.Color outColor)
        {
            ColorDialog dialog = new ColorDialog();

            // outColor is changed only when the user presses OK, and the call returns false with
            // the caller's colour untouched on cancel.
            if (dialog.ShowDialog() == DialogResult.OK)
            {
                outColor = new System.Windows.Media.Color
                {
                    A = dialog.Color.A,
                    R = dialog.Color.R,
                    G = dialog.Color.G,
                    B = dialog.Color.B
                };

                return true;
            }

            return false;
        }

        /// <summary>
        /// Launches the file chooser for the provided file types
        /// </summary>
        /// <param name="fileTypes">The file types</param>
        /// <param name="dialogType">Specified whether this is and opened or a saved dialog</param>
        /// <returns>The file path if the user selects a file, empty otherwise</returns>
        public string LaunchFileChooser(IEnumerable<FileChooser.FileType> fileTypes, FileChooser.DialogType dialogType)
        {
            Contract.Requires(fileTypes != null);
            // The chooser starts with an empty initial name. The result is passed through as is.
            return FileChooser.GetFileName(String.Empty, fileTypes, dialogType);
        }

        /// <summary>
        /// Asks the user for a size in the shell dialog, starting from the given one.
        /// </summary>
        /// <returns>True if the dialog had an OK clicked (size then holds the choice).</returns>
        public bool LaunchSizeSelectorDialog(string title, string label, ref PhysicalSize size)
        {
            var dataContext = new SizeSelectionDialogViewModel(this._services) { Title = title, Label = label };
            if (size != null)
            {
                dataContext.Size = size;
            }
            if (!this.LaunchShellDialog(dataContext))
            {
                return false;
            }
            size = dataContext.Size;
            return true;
        }

        /// <summary>
        /// Launches the shell dialog
        /// </summary>
        /// <param name="dataContext">The base view model</param>
        /// <returns>True if the dialog had an OK clicked. Otherwise, false</returns>
        public bool LaunchShellDialog(BaseDialogViewModel dataContext)
        {
            Contract.Requires(dataContext != null);

            DialogShell dialog = new DialogShell();
            dialog.DataContext = dataContext;
            this._applicationWindow.ReparentWindow(dialog);

            bool? result = dialog.ShowDialog();
            // A null result from ShowDialog counts as not confirmed.
            return result.GetValueOrDefault();
        }

        /// <summary>
        /// Launches the Drawing Tool Configuration Panel
        /// </summary>
        public void LaunchEditDrawingToolTypeOptions(ChartProxy chartProxy)
        {
            // No null check is made on chartProxy here, and the dialog's result is ignored.
            DrawingToolboxOptionsViewModel dataContext = DrawingToolboxOptionsViewModel.CreateToolTypeOptionsViewModel(this._services, chartProxy);
            this.LaunchShellDialog(dataContext);
        }

        /// <summary>
        /// Launches the Drawing Tool Configuration Panel
        /// </summary>
        /// <param name="drawingSeries">The DrawingSeriesProxy that is used for configuring the Shep's DrawingSeries.</param>
        /// <param name="chartProxy">The ChartProxy used for configuring the CEF DrawingSeries.</param>
        /// <returns>True if the dialog had an OK clicked. Otherwise, false</returns>
        public bool LaunchEditDrawingToolInstanceOptions(DrawingSeriesProxy drawingSeries, ChartProxy chartProxy)
        {
            Contract.Requires(drawingSeries != null);
            DrawingToolboxOptionsViewModel dataContext = DrawingToolboxOptionsViewModel.CreateToolInstanceOptionsViewModel(this._services, chartProxy, drawingSeries);
            return this.LaunchShellDialog(dataContext) ? true : false;
        }

        /// <summary>
        /// Triggers a MessageBoxEx with the message
        /// </summary>
        /// <param name="message">The message of the notification</param>
        void IErrorNotifier.NotifyError(string message)
        {
            Contract.Requires(message != null);
            // Errors reported through IErrorNotifier use the same timed message box as other
            // errors, with only an OK button.
            this.LaunchMessageBox(message, MessageBoxButton.OK, MessageBoxImage.Hand);
        }

        /// <summary>
        /// Wrapper for all dialog launches, to time their display
        /// </summary>
        /// <param name="showDialogAction">The action that displays the dialog.</param>
        /// <param name="message">The string of the dialog to log</param>
        private void TimeDialog(Action showDialogAction, string message)
        {
            Contract.Requires(showDialogAction != null);

            // The logging service is looked up on every call, so a missing service throws when a
            // box is shown rather than at construction.
            ILoggingService log = _services.GetServiceOrThrow<ILoggingService>();
            IBaseLogInfoManager logger = log.GetLogger(LoggingConstants.SyvarelStartupLoggingKey);
            // The log item is built lazily, through a factory, only when the timed entry is
            // written.
            logger.TimeAction(
                LoggingConstants.DialogOpen,
                showDialogAction,
                () => new DialogLogItem(message));
        }

        /// <summary>
        /// Wrapper for all dialog launches, to time their display; however, this is for dialogs that return a value
        /// </summary>
        /// <param name="showDialogFunc">The function that displays the dialog.</param>
        /// <param name="message">The string of the dialog to log</param>
        /// <returns>The value returned from the dialog's MessageBoxResult</returns>
        private T TimeDialog<T>(Func<T> showDialogFunc, string message)
        {
            Contract.Requires(showDialogFunc != null);

            ILoggingService log = _services.GetServiceOrThrow<ILoggingService>();
            IBaseLogInfoManager logger = log.GetLogger(LoggingConstants.SyvarelStartupLoggingKey);
            // Same timing as the Action overload, but the function's return value is passed back
            // to the caller.
            T returnValue = logger.TimeFunc(
                LoggingConstants.DialogOpen,
                showDialogFunc,
                () => new DialogLogItem(message));

            return returnValue;
        }
    }
}
