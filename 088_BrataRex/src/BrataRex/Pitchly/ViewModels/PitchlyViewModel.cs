using BrataRex.Pitchly.Interfaces;
using BrataRex.Pitchly.Models;
using BrataRex.Pitchly.Services;
using DMInterfaces.Pitchbook;
using DMInterfaces.Pitchbook.Models;
using DMInterfaces.Pitchly;
using DMInterfaces.Pitchly.Models;
using BelreVo.Interop.Browser;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.Logging;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Windows.Input;

namespace BrataRex.Pitchly.ViewModels
{
    /// <summary>
    /// View model behind the Pitchly panel. It exposes "export", "getSlideSize" and
    /// "exportScreenVisible" to the web app under the "fdsPitchly" namespace and pushes
    /// "onSlideSizeUpdated" when the target placeholder changes.
    /// </summary>
    public class PitchlyViewModel : IPitchlyViewModel, INotifyPropertyChanged
    {
        private readonly IServiceBroker _serviceBroker;
        private readonly IInsertPitchbookSlidesUrlService _insertPitchbookSlidesUrlService;
        private readonly ISlideSizeService _sizeService;
        /// <summary>
        /// Stays null until ConfigureBrowserCommand runs with a usable browser object, so
        /// SendSlideSize is skipped and only logged before then.
        /// </summary>
        private IBrowserControlWrapper _browserControlWrapper;
        /// <summary>
        /// Null means the whole slide is the export target and the size reported to Pitchly.
        /// </summary>
        private IPowerPointShapeInfo _placeholder;
        private bool _isExportScreenVisible;

        public PitchlyViewModel(
            IServiceBroker serviceBroker,
            IInsertPitchbookSlidesUrlService insertPitchbookSlidesUrlService,
            ISlideSizeService sizeService,
            ICommand showErrorCommand)
        {
            _serviceBroker = serviceBroker;
            _insertPitchbookSlidesUrlService = insertPitchbookSlidesUrlService;
            _sizeService = sizeService;
            ShowErrorCommand = showErrorCommand;

            ConfigureBrowserCommand = new RelayCommand(ConfigureBrowser);
            SelectPlaceholderCommand = new RelayCommand(SelectPlaceholderToPitchlyExport);
        }

        /// <summary>
        /// This is intended to be used for tests only.
        /// </summary>
        /// <returns>the placeholder shape, if it exists</returns>
        internal IPowerPointShapeInfo GetPlaceholder()
        {
            return _placeholder;
        }

        /// <summary>
        /// Whether the Pitchly export screen is currently visible.
        /// </summary>
        public bool IsExportScreenVisible
        {
            get => _isExportScreenVisible;
            set => SetField(ref _isExportScreenVisible, value);
        }

        /// <summary>
        /// Command to configure the browser. Intended to be invoked from the view.
        /// </summary>
        public ICommand ConfigureBrowserCommand { get; }

        /// <summary>
        /// Command to show a fatal error in the dialog window.
        /// </summary>
        public ICommand ShowErrorCommand { get; }

        /// <summary>
        /// Command to select a placeholder to export to
        ///
        /// See <see cref="PlaceholderSelecting"/>
        /// </summary>
        public ICommand SelectPlaceholderCommand { get; }

        /// <summary>
        /// Whether the panel should expand/collapse automatically, as last reported by Pitchly.
        /// </summary>
        public bool AutoExpandCollapsePanel { get; set; }

        /// <summary>
        /// Event to fire before export
        /// </summary>
        public event EventHandler Exporting;

        /// <summary>
        /// Event to fire after export
        /// </summary>
        public event EventHandler<ExportedEventArgs> Exported;

        /// <inheritdoc/>
        public void SetPlaceholder(IPowerPointShapeInfo placeholder)
        {
            _placeholder = placeholder;
            // Pitchly is told the new target size straight away, so it can lay out content for the
            // placeholder before the next export.
            SendSlideSize();
        }

        /// <inheritdoc/>
        public void ClearPlaceholder()
        {
            _placeholder = null;
            // Clearing the placeholder sends the full slide size so Pitchly stops sizing for the
            // old shape.
            SendSlideSize();
        }

        /// <summary>
        /// Event to fire when selecting a placeholder to export to.
        /// Implementer is expected to react to this event and take over focus from Pitchly while selecting.
        /// Once done, implementer should set the placeholder in this view model.
        /// </summary>
        public event EventHandler PlaceholderSelecting;

        private void SelectPlaceholderToPitchlyExport(object obj)
        {
            PitchlyLog.LogSelectPlaceholderUsage();
            // Only raises the event. The handler is expected to call SetPlaceholder or
            // ClearPlaceholder once the user is done.
            PlaceholderSelecting?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Configures the browser control.
        /// </summary>
        /// <param name="obj">The browser control wrapper.</param>
        private void ConfigureBrowser(object obj)
        {
            // Unknown objects are ignored, and so is null, which matches no case. The wrapper
            // field is then left null, and nothing is registered or loaded.
            if (!TryExtractBrowserWrapper(obj, out _browserControlWrapper))
            {
                return;
            }

            // Settings are loaded before functions are registered and before the URL loads, so the
            // page starts with the bindings already in place.
            _browserControlWrapper.LoadSettings(PitchlyConfiguration.PitchlyBrowserControlConfiguration);

            _browserControlWrapper.RegisterJsFunction("export", "fdsPitchly", Export);
            _browserControlWrapper.RegisterJsFunction("getSlideSize", "fdsPitchly", ReturnSlideSize);
            _browserControlWrapper.RegisterJsFunction("exportScreenVisible", "fdsPitchly", HandleExportScreenVisibleChange);
            // The event must be registered here before SendSlideSize can execute it through the
            // event callback registry.
            _browserControlWrapper.RegisterJsEvent("onSlideSizeUpdated", "fdsPitchly");

            string pitchlyUrl = GetPitchlyUrl();
            _browserControlWrapper.LoadUrl(pitchlyUrl);
        }


        #region Private Methods/Handlers

        /// <summary>
        /// Helper function to extract <see cref="IBrowserControlWrapper"/> out of view model.
        /// </summary>
        /// <param name="obj">The view model.</param>
        /// <param name="browserControlWrapper">The wrapper that gets returned based on the view model inputted.</param>
        /// <returns>Whether the function succeded in finding <paramref name="browserControlWrapper"/>.</returns>
        private static bool TryExtractBrowserWrapper(object obj, out IBrowserControlWrapper browserControlWrapper)
        {
            bool succeeded = false;
            browserControlWrapper = null;

            // A ready wrapper is taken as is, so tests can pass a fake. A raw BrowserControl is
            // wrapped here.
            switch (obj)
            {
                case IBrowserControlWrapper browserWrapper:
                    browserControlWrapper = browserWrapper;
                    succeeded = true;
                    break;
                case BrowserControl browserControl:
                    browserControlWrapper = new BrowserControlWrapper(browserControl);
                    succeeded = true;
                    break;
            }

            return succeeded;
        }

        /// <summary>
        /// Browser control currently only support ASYNC callbacks, even when the JS function call might be synchronous.
        ///
        /// This method is invoked when the browser app raises a <code>JSAPIResultFunction</code> (see <see cref="ConfigureBrowser"/>).
        /// When the function is executed, it will either call <c>OnSuccess</c> or <c>OnError</c> on the callback.
        /// </summary>
        /// <param name="args">
        /// First element is the signed URL for the pptx file to be downloaded.
        /// </param>
        /// <param name="callback">The callback for browser to call back into js.</param>
        private async void Export(Array args, IReturnValueCallback callback)
        {
            // This is async void, so every exception must be caught here or it would escape to the
            // synchronization context. That is why both catch blocks swallow everything.
            try
            {
                var (pptxUrl, shouldGroupElements, shouldDeletePlaceholder) = new PitchlyExportData(args);
                // A missing or unparsable group flag counts as true both in this log and in the
                // insert options below.
                PitchlyLog.LogExportUsage(new PitchlyLog.ExportUsageData(shouldGroupElements ?? true, AutoExpandCollapsePanel));
                // Exporting is raised before the download starts. Exported is raised on every
                // path, and ExportSucceeded stays false except on success.
                Exporting?.Invoke(this, EventArgs.Empty);

                await _insertPitchbookSlidesUrlService.InsertSlidesFromUrlAsync(
                    pptxUrl,
                    new InsertPitchbookPowerPointSlidesOptions(
                        _placeholder,
                        shouldGroupElements ?? true,
                        shouldDeletePlaceholder ?? false));
                // The JS promise is resolved only after the slides have been inserted.
                callback.OnSuccess(null);

                var eventArgs = new ExportedEventArgs { ExportSucceeded = true };
                Exported?.Invoke(this, eventArgs);
            }
            catch (HttpRequestException e)
            {
                Log.Error("Error making request using download url.", e);
                Exported?.Invoke(this, new ExportedEventArgs());
                // On a download failure the callback is neither resolved nor rejected. Instead the
                // host shows its fatal error dialog.
                ShowErrorCommand.Execute(null);
            }
            catch (Exception e)
            {
                string errorString = "Failed to handle Pitchly export. " + e.Message;

                Log.Error(errorString, e);
                Exported?.Invoke(this, new ExportedEventArgs());

                // The web app receives the exception message, with the same prefix that is logged.
                callback.OnError(errorString);
            }
        }

        /// <summary>
        /// Method to be invoked when fds-pitchly fires an event to get selected placeholder width/height
        /// </summary>
        /// <param name="args">
        /// This method doesn't parse args as this doesn't require any input for now.
        /// </param>
        /// <param name="callback">
        /// The callback method in JS to be called back into
        /// During this method, we return a payload containing placeholder width and height
        /// </param>
        internal void ReturnSlideSize(Array args, IReturnValueCallback callback)
        {
            try
            {
                // Args are ignored. With no placeholder the slide size comes from the size
                // service. Otherwise the size is read from the shape in inches.
                IJavaScriptObject payload = CreateSlideSize(_placeholder).ToJavaScriptObject();
                callback.OnSuccess(payload);
            }
            catch (Exception e)
            {
                Log.Error("Failed to get slide size.", e);
                callback.OnError("Failed to get slide size.");
            }
        }

        /// <summary>
        /// Method to be invoked when the placeholder changes to tell Pitchly to fire <code>onSlideSizeUpdated</code> event.
        /// The event contains the arguments of the width and height of the selected placeholder or the whole slide if no placeholder is selected
        /// </summary>
        private void SendSlideSize()
        {
            if (_browserControlWrapper == null)
            {
                Log.Error("The slide/placeholder size could not be set as the BrowserControlWrapper was not initialized.");
                return;
            }
            try
            {
                var payload = CreateSlideSize(_placeholder).ToArguments();
                _browserControlWrapper.ExecuteJsEvent("onSlideSizeUpdated", "fdsPitchly", payload);
            }
            catch (Exception e)
            {
                // Failures are logged only, because this runs from SetPlaceholder and
                // ClearPlaceholder and must not break the selection flow.
                Log.Error("Failed to send the slide/placeholder size to Pitchly.", e);
            }
        }


        /// <summary>
        /// Creates the PitchlySlideSize model.
        /// If <c>placeholder</c> is null, it will default to full-slide.
        /// </summary>
        /// <param name="placeholder">The selected <c>PowerPoint</c> <c>placeholder</c></param>
        /// <returns>The <c>PitchlySlideSize</c> model.</returns>
        private PitchlySlideSize CreateSlideSize(IPowerPointShapeInfo placeholder)
        {
            double width, height;
            if (placeholder == null)
            {
                width = _sizeService.GetSlideWidth();
                height = _sizeService.GetSlideHeight();
                return new PitchlySlideSize(width, height);
            }

            width = placeholder.GetShapeWidthInInches();
            height = placeholder.GetShapeHeightInInches();

            return new PitchlySlideSize(width, height);
        }

        /// <summary>
        /// Method to be invoked when Pitchly reports that its export screen was shown or hidden.
        /// </summary>
        /// <param name="args">
        /// First element is whether the export screen is visible, the optional second element is whether the panel should auto expand/collapse.
        /// </param>
        /// <param name="callback">The callback for browser to call back into js.</param>
        private void HandleExportScreenVisibleChange(Array args, IReturnValueCallback callback)
        {
            try
            {
                var (exportScreenIsVisible, autoExpandCollapsePanel) = new PitchlyExportScreenVisibleData(args);
                // A missing or unparsable second argument turns auto expand/collapse off. The flag
                // is set before the visibility so that PropertyChanged listeners see the current
                // value.
                AutoExpandCollapsePanel = autoExpandCollapsePanel ?? false;
                // SetField raises PropertyChanged only when visibility actually changes, so a
                // repeated report does not notify the view again.
                IsExportScreenVisible = exportScreenIsVisible;
                callback.OnSuccess(null);
            }
            catch (Exception e)
            {
                string errorString = "Failed to handle Pitchly export screen visible change. " + e.Message;

                Log.Error(errorString, e);
                callback.OnError(errorString);
            }
        }

        /// <summary>
        /// Determines the pitchly url based on the wealth-reports-my service.
        /// Since this url contains a node in it, we need to make sure the path tills end with '/'
        /// </summary>
        /// <returns>the url for Pitchly to be loaded.</returns>
        private string GetPitchlyUrl()
        {
            var baseUrl = _serviceBroker.Url("wealth-reports-my");
            if (!baseUrl.EndsWith("/"))
            {
                baseUrl += "/";
            }

            return new Uri(new Uri(baseUrl, UriKind.Absolute), "pitchly").ToString();
        }

        #endregion

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        protected bool SetField<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            // Returns false and raises no event when the value is unchanged.
            if (EqualityComparer<T>.Default.Equals(field, value))
            {
                return false;
            }

            field = value;
            OnPropertyChanged(propertyName);
            return true;
        }
    }
}
