/*
 * Connects the host application interface to a BrowserControl used as the root visual. Host calls
 * for load, save, zoom, print, actions and script commands go either to the control or to optional
 * handler delegates. CreateRootVisual builds and initializes the control, subscribes to the base
 * class's property changes and to host setting changes, and only then turns NotificationsEnabled
 * on. HandlePropertyChanged pushes toolbar visibility, symbols and portfolios onward while
 * notifications are on. The new setters here switch notifications off around their base
 * assignment, so a change raised during that assignment is ignored. Browser messages go out
 * through an interop object created for each message.
 */
using BelreVo.Interop.BelreVoApp;
using BelreVo.Platform.ApplicationInterface;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Visual = System.Windows.Media.Visual;
using BelreVo.Platform.ApplicationInterface.Scripting;
using System.ComponentModel;
using System.Windows.Threading;

namespace BelreVo.Platform.Browser
{
    public class BrowserApplication : BrowserApplicationInterface
    {
        /// <summary>
        /// Null until CreateRootVisual has returned, or if the root visual is not a BrowserControl;
        /// members that dereference it without ?. would then throw a NullReferenceException.
        /// </summary>
        private BrowserControl Control => RootVisual as BrowserControl;

        public BrowserApplication()
        {
            // The empty using block creates the object returned by BrowserTimerFactory.Create with
            // this label and disposes it straight away, marking the moment of construction.
            BrowserInstancesCounter.Increment();

            using (BrowserTimerFactory.Create("Browser constructed"))
            {
            }
        }

        protected override Visual CreateRootVisual()
        {
            var browserControl = new BrowserControl();
            // The control receives this application before any change handlers are attached.
            browserControl.Initialize(this);

            // Each call to CreateRootVisual adds another pair of subscriptions, so a second call
            // would make every change run its handler twice.
            PropertyChanged += ((object s, PropertyChangedEventArgs e) =>
            {
                HandlePropertyChanged(e.PropertyName);
            });

            HostApplicationSettings.PropertyChanged += ((object s, PropertyChangedEventArgs e) =>
            {
                HandleHostSettingChanged(e.PropertyName);
            });

            // Notifications are switched on only after the control exists and both handlers are
            // attached, so HandlePropertyChanged can safely use Control.
            NotificationsEnabled = true;

            return browserControl;
        }

        /// <summary>
        /// Passes the host window handle from the base class on to the control.
        /// </summary>
        protected override void UpdateAppHwnd() => Control.SetAppHwnd(PluginAppHwnd);

        public override void SendBrowserMessage(string message)
        {
            // The interop object is created anew on every call; a failed cast to
            // IBelreVoAppInternal6 throws instead of dropping the message.
            var iBelreVoApp = new BelreVoAppInternalClass() as IBelreVoAppInternal6;
            if (iBelreVoApp == null)
            {
                throw new Exception("Could not create the BelreVoAppInternal object");
            }
            iBelreVoApp.SendBrowserMessage(message);
        }

        /// <summary>
        /// Dispatches on the changed property's name and returns early while notifications are off;
        /// names other than the three listed are ignored.
        /// </summary>
        private void HandlePropertyChanged(string name)
        {
            if (!NotificationsEnabled)
            {
                return;
            }

            switch (name)
            {
                case nameof(ToolbarVisible):
                    ToolbarVisibilityHandler?.Invoke(ToolbarVisible);
                    break;

                case nameof(ActiveSymbols):
                    // The symbols are copied into a new List, so the control gets its own snapshot
                    // instead of the live enumerable.
                    Control.SetSymbols(new List<string>(ActiveSymbols));
                    break;

                case nameof(ActivePortfolios):
                {
                    // The portfolio properties are converted into a dictionary and handed to the
                    // control tagged as PortfolioSource.Set.
                    var dictPortfolios = PortfolioConversions.PortfolioPropertiesToDictionary(ActivePortfolios);
                    Control.SetPortfolios(dictPortfolios, PortfolioSource.Set);
                    break;
                }
                default:
                    break;
            }
        }

        private void HandleHostSettingChanged(string name)
        {
            // HomeExchange is the only host setting this class reacts to.
            if (name == nameof(HostApplicationSettings.HomeExchange))
            {
                OnLocalExchangeChanged(HostApplicationSettings.HomeExchange);
            }
        }

        public override void Load() => Control.LoadFromAppState(State);

        public override void Save()
        {
            // The content is notified before SaveSettings writes into State, so it can act before
            // the state is captured.
            Control.NotifyContentAboutSave();
            Control.SaveSettings(State);
        }

        public override void Print() => PrintHandler?.Invoke();

        public override void UpdateState(IApplicationState appState)
        {
            // State that is not a string-keyed dictionary is ignored without error.
            var dict = appState as IDictionary<string, object>;
            if (dict == null)
            {
                return;
            }
            Control.UpdateFromAppState(dict);
        }

        public override void Download() => DownloadHandler?.Invoke();

        public override void ZoomIn() => ZoomInHandler?.Invoke();

        public override void ZoomOut() => ZoomOutHandler?.Invoke();

        public override void ZoomReset() => ZoomResetHandler?.Invoke();

        public override void RefreshData() => RefreshDataHandler?.Invoke();

        protected override void OnLocked()
        {
            //Fires when docked into the custom layout
            OnLockedHandler?.Invoke();
        }

        protected override void OnUnlocked()
        {
            //Fires when undocked from the custom layout
            OnUnLockedHandler?.Invoke();
        }

        /*
         * Forces the content app to refresh itself when the application window is being moved on a different monitor
         */
        public override void OnScreenPositionChanging()
        {
            ScreenPositionChangingHandler?.Invoke();
        }

        public override void SetFocusOnIdentifierWidget()
        {
            Control.SetFocusOnIdentifierWidget();
        }

        public override void Action(string action, string payload) => Control.Action(action, payload);

        #region ActivitySubscriptionProperties

        /// <summary>
        /// Because these properties use new, only calls made through a BrowserApplication-typed
        /// reference reach these setters. Assignments made through the base type skip the
        /// suppression, and their notifications are handled.
        /// </summary>
        public new IEnumerable<string> ActiveSymbols
        {
            get { return base.ActiveSymbols; }
            set
            {
                try
                {
                    // The finally block sets notifications to true whatever their earlier value,
                    // even when the base setter throws.
                    NotificationsEnabled = false;
                    base.ActiveSymbols = value;
                }
                finally
                {
                    NotificationsEnabled = true;
                }
            }
        }

        public new IEnumerable<PortfolioProperties> ActivePortfolios
        {
            get { return base.ActivePortfolios; }
            set
            {
                try
                {
                    NotificationsEnabled = false;
                    base.ActivePortfolios = value;
                }
                finally
                {
                    NotificationsEnabled = true;
                }
            }
        }

        public new bool ToolbarVisible
        {
            get { return base.ToolbarVisible; }
            set
            {
                try
                {
                    NotificationsEnabled = false;
                    base.ToolbarVisible = value;
                }
                finally
                {
                    NotificationsEnabled = true;
                }
            }
        }
        protected override void Shutdown()
        {
            // The control is disposed before the base shutdown runs.
            Control?.Dispose();
            base.Shutdown();
        }
        #endregion
        #region atlasscript

        /// <summary>
        /// Dispatcher.CurrentDispatcher belongs to the calling thread, so Invoke runs the lambda
        /// synchronously on that same thread. Ticker, file and callback are bundled into a
        /// ScriptBuilderInfo for the control; the three script actions below follow the same
        /// pattern.
        /// </summary>
        [ScriptActionAttribute("PDF")]
        public void ExecuteScriptPDFAction(string ticker, string file, ScriptResultCallback scriptCallback)
        {
            Dispatcher.CurrentDispatcher.Invoke(() => Control.ExecuteScriptPDFAction(new ScriptBuilderInfo(ticker, file, scriptCallback)));
        }

        [ScriptActionAttribute("PRINT")]
        public void ExecuteScriptPrintAction(string ticker, string file, ScriptResultCallback scriptCallback)
        {
            Dispatcher.CurrentDispatcher.Invoke(() => Control.ExecuteScriptPrintAction(new ScriptBuilderInfo(ticker, file, scriptCallback)));

        }

        [ScriptActionAttribute("SPREADSHEET")]
        public void ExecuteScriptSpreadSheetAction(string ticker, string file, ScriptResultCallback scriptCallback)
        {
            Dispatcher.CurrentDispatcher.Invoke(() => Control.ExecuteScriptSpreadSheetAction(new ScriptBuilderInfo(ticker, file, scriptCallback)));
        }

        [ScriptActionAttribute("DOCUMENT")]
        public void ExecuteScriptDocumentAction(string ticker, string file, ScriptResultCallback scriptCallback)
        {
            Dispatcher.CurrentDispatcher.Invoke(() => Control.ExecuteScriptDocumentAction(new ScriptBuilderInfo(ticker, file, scriptCallback)));
        }
        #endregion
    }
}
