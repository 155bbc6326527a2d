/*
 * A window that hosts a browser-based file picker and turns its result into PickedDriveItem
 * objects. The constructor builds the browser wrapper, a web app loader and a FilePickerApp, using
 * options derived from the caller's path, extension filter, multi-select flag and view type.
 * Window_Loaded then asks the app to load the picker. The window closes when either the browser
 * control closes or the app requests it. Window_Closed then reads the app's Result into
 * PickedItems before disposing the loader and the wrapper.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Windows;
using BrataRex.FilePicker.Models;
using EvtaTra.UIControls.VBCompatibleControls;
using EvtaTra.Utilities;
using DMUtilities;
using QuavoTec;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline;
using BelreVo.Platform.Browser;
using BelreVo.Utilities.Office.OfficeBrowserControlWrapper;
using Microsoft.VisualBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ViewType = BrataRex.FilePicker.ViewType;

namespace BrataRex.FilePicker
{
    public partial class FilePickerDialog : CompatibleWindow
    {
        private readonly BrowserControl _browserControl;
        private readonly FilePickerApp _filePickerApp;
        private readonly IWebAppLoader _webAppLoader;
        private readonly OfficeBrowserControlWrapper _browserControlWrapper;

        /// <summary>
        /// Stays null until the window closes. It also stays null if the app produced no Result or
        /// the conversion threw.
        /// </summary>
        public IReadOnlyCollection<PickedDriveItem> PickedItems { get; private set; }

        public FilePickerDialog(IntPtr parentWindowHandle,
            string defaultFilePath,
            string fileExtFilter,
            bool multiSelect = false,
            ViewType viewType = ViewType.Files) : base(parentWindowHandle)
        {
            // A zero handle is only logged, and construction continues.
            if (parentWindowHandle == IntPtr.Zero)
            {
                Logger.LogError(message: "Parent window handle is not being passed in.");
            }

            InitializeComponent();
            _browserControl = FilePickerBrowserControl;
            _browserControl.Closed += (sender, args) => Close();
            _browserControlWrapper =
                new OfficeBrowserControlWrapper(_browserControl, FilePickerConstants.BrowserState);

            _webAppLoader = new WebAppLoader(_browserControlWrapper);

            FilePickerInputOptions filePickerInputOptions = GetInputOptions(defaultFilePath, fileExtFilter, multiSelect, viewType);

            _browserControl.BrowserWindow.jsPromiseRegistry.Reset();

            // Dialogs the app requests are marshalled onto the dispatcher of the thread that is
            // building this window.
            _filePickerApp = new FilePickerApp(filePickerInputOptions,
                _browserControl.BrowserWindow.jsPromiseRegistry,
                _webAppLoader,
                SharePointOnlineFactories.CreateOrGetTokenManager(),
                new DispatchedWinformDialogWrapper(new CustomWinformDialogWrapper(), System.Windows.Threading.Dispatcher.CurrentDispatcher));

            _filePickerApp.CloseRequested += (sender, args) => Close();
        }

        /// <summary>
        /// Maps the dialog arguments to picker options. An empty path or filter becomes null. The
        /// filter is split on commas without trimming, so "docx,xlsx" gives ["docx","xlsx"] but
        /// "docx, xlsx" keeps " xlsx". Search is always enabled. Picked items are requested through
        /// a Graph drive-item query that selects id, parentReference, webDavUrl and
        /// content.downloadUrl.
        /// </summary>
        private static FilePickerInputOptions GetInputOptions(string defaultFilePath, string fileExtFilter, bool multiSelect, ViewType viewType)
        {
            return new FilePickerInputOptions
            {
                EntryLocationUrl = string.IsNullOrEmpty(defaultFilePath) ? null : defaultFilePath,
                PickerOptions = new OneDriveFilePickerInputOptions
                {
                    TypesAndSources = new TypesAndSourcesConfiguration
                    {
                        Mode = SelectionTypeFromViewType(viewType),
                        Filters = string.IsNullOrEmpty(fileExtFilter) ? null : fileExtFilter.Split(',').ToList()
                    },
                    Selection = new SelectionConfiguration { Mode = multiSelect ? SelectionMode.Multiple : SelectionMode.Single },
                    Search = new SearchConfiguration { Enabled = true }
                },
                PickedItemsOptions = new PickedItemsOptions
                {
                    Mode = PickedItemMode.GraphDriveItemQuery,
                    GraphDriveItemQuery = new GraphDriveItemQueryOptions
                    {
                        QueryParameters =
                            $"$select=id,parentReference,webDavUrl,content.downloadUrl"
                    }
                }
            };
        }

        /// <summary>
        /// None maps to All. Any value outside the enum throws ArgumentOutOfRangeException.
        /// </summary>
        private static SelectionType SelectionTypeFromViewType(ViewType viewType)
        {
            return viewType switch
            {
                ViewType.None => SelectionType.All,
                ViewType.Files => SelectionType.Files,
                ViewType.Folders => SelectionType.Folders,
                _ => throw new ArgumentOutOfRangeException(nameof(viewType), viewType, null)
            };
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            _filePickerApp.LoadPicker();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            try
            {
                // Null tokens are skipped. Each remaining token is deserialised into the response
                // model, and a missing required field throws. The webDavUrl is percent-decoded, so
                // %20 becomes a space. Any failure is logged and leaves PickedItems unset.
                PickedItems = _filePickerApp.Result?
                    .Where(token => token != null)
                    .Select(token => token.ToObject<FilePickerDriveItemResponse>())
                    .Select(response => new PickedDriveItem(response.Id,
                        response.ParentReference.DriveId,
                        response.WebDavUrl == null ? null : Uri.UnescapeDataString(response.WebDavUrl),
                        response.DownloadUrl))
                    .ToList();
            }
            catch (Exception exc)
            {
                Logger.LogError("The picked drive item could not be retrieved from the file picker app.", exc);
            }

            // Disposal follows the result read. A failure while disposing the wrapper is logged
            // rather than thrown.
            _webAppLoader?.Dispose();
            try
            {
            _browserControlWrapper?.Dispose();
            }
            catch(Exception exc)
            {
                Logger.LogError("Exception caught while trying to dispose of the browser control for the file picker.", exc);
            }
        }


        /// <summary>
        /// Wraps a dialog wrapper so that each ShowDialog runs on the given dispatcher at
        /// ApplicationIdle priority. Invoke blocks the caller until the dialog returns its
        /// MsgBoxResult.
        /// </summary>
        private class DispatchedWinformDialogWrapper : ICustomWinformDialogWrapper
        {
            private readonly ICustomWinformDialogWrapper _dialogWrapper;
            private readonly System.Windows.Threading.Dispatcher _dispatcher;

            public DispatchedWinformDialogWrapper(ICustomWinformDialogWrapper dialogWrapper, System.Windows.Threading.Dispatcher dispatcher)
            {
                _dialogWrapper = dialogWrapper;
                _dispatcher = dispatcher;
            }
            public MsgBoxResult ShowDialog(string message, CustomWinformDialogOptions options = null)
            {
                return _dispatcher.Invoke(() => _dialogWrapper.ShowDialog(message, options), System.Windows.Threading.DispatcherPriority.ApplicationIdle);
            }
        }
    }
}
