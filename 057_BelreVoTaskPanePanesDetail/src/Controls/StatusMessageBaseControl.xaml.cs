using System;
using System.Windows;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// A wrapper control for the <see cref="StatusMessageControl"/>.
    /// </summary>
    public partial class StatusMessageBaseControl : RegionManagerControlBase, IContextConnectionChangedHandler, IContextChangedHandler
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public StatusMessageBaseControl()
        {
            InitializeComponent();

            // Control has a data context backed by StatusMessageControlViewModel.
            this.StatusMessageInfo = new StatusMessageControlViewModel();
        }

        /// <summary>
        /// Refreshes the pane and updates the visibility of the control when a new context is received.
        /// </summary>
        /// <param name="contextManager">A reference to the <see cref="ContextManagerBase"/>.</param>
        /// <param name="isConnected">A value indicating whether a BelreVo connection exists.</param>
        /// <returns>A value indicating whether the context was refreshed.</returns>
        private bool RefreshOnNewContext(ContextManagerBase contextManager, bool isConnected)
        {
            // Connection state takes precedence: with no connection the message shows whatever the
            // selection; when connected it shows only when the current query has no selection
            // value.
            if (isConnected == false || String.IsNullOrEmpty(contextManager.CurrentQuery.SelectionValue))
            {
                // Show the control
                this.RefreshViewModel(isConnected);
                // The view model is refreshed before loading so the control never appears with the
                // previous message.
                this.LoadControl();
                // The return value tells callers that a status message was shown, which counts as
                // a loggable start-up event.
                return true;
            }

            this.UnloadControl();
            return false;
        }

        /// <summary>
        /// Refresh on excel context change.
        /// </summary>
        /// <param name="contextManager"></param>
        /// <param name="e"></param>
        public void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
        {
            RefreshOnSelectionChanged(contextManager);
        }

        /// <summary>
        /// Handles the context changed event by showing or hiding the details control based on the context and connection state.
        /// </summary>
        /// <param name="contextManager">A reference to the <see cref="ContextManagerBase"/>.</param>
        /// <param name="e">The <see cref="ConnectionStatusChangedEventArgs"/> containing information about the event.</param>
        public void HandleConnectionStatusChanged(ContextManagerBase contextManager, ConnectionStatusChangedEventArgs e)
        {
            try
            {
                // The return value is ignored here, so connection changes never report start-up
                // timing.
                this.RefreshOnNewContext(contextManager, e.IsConnected);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Registers the control with the context manager.
        /// </summary>
        /// <param name="contextManager"></param>
        public virtual void Register(ContextManagerBase contextManager)
        {
            contextManager.RegisterContextHandler(this);
        }

        /// <summary>
        /// Unregisters the control from the context manager.
        /// </summary>
        /// <param name="contextManager"></param>
        public virtual void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }

        /// <summary>
        /// Refreshes the detail pane and layout when the SelecitonChanged fires.
        /// </summary>
        private void RefreshOnSelectionChanged(ContextManagerBase contextManager)
        {
            try
            {
                bool logEvent = false;

                switch (contextManager.CurrentSelectionContext)
                {
                    // Word charts without FDS data are handled exactly like cell selections.
                    case ContextSelectionType.WORD_NON_FDS_CHART:
                    case ContextSelectionType.CELLSELECTION:
                        logEvent = RefreshOnNewContext(contextManager, contextManager.HasOnlineConnection);
                        break;

                    case ContextSelectionType.OFFICE_OBJECT:
                    case ContextSelectionType.NEWQUERYTABLE:
                        {
                            // Office objects and new query tables show a message only when
                            // offline; when online the detail comes from other controls.
                            if (contextManager.HasOnlineConnection == false)
                            {
                                this.RefreshViewModel(contextManager.HasOnlineConnection);
                                logEvent = true;
                                this.LoadControl();
                            }
                            else
                            {
                                this.UnloadControl();

                                // For PowerPoint, even if we open a document which does not contain widgets at all, we need to log this event - no widgets is NOT the no document case.
                                if (contextManager.CurrentSelectionContext == ContextSelectionType.OFFICE_OBJECT 
                                    && Globals.OfficeAppInfo.Name == "Microsoft PowerPoint")
                                {
                                    // This flags the PowerPoint case as loggable even though the
                                    // control is unloaded, so start-up timing is still recorded.
                                    logEvent = true;
                                }
                            }
                            break;
                        }

                    case ContextSelectionType.NO_QUERY_FOUND:
                        this.RefreshViewModel(contextManager.HasOnlineConnection);
                        logEvent = true;
                        this.LoadControl();
                        break;

                    case ContextSelectionType.NO_COMMENT_OBJECT:
                        // isCorrectView false asks the view model for the message that no comment
                        // object was found.
                        RefreshViewModel(contextManager.HasOnlineConnection, isCorrectView: false);
                        logEvent = true;
                        LoadControl();
                        break;

                    default:
                        // Any other selection type hides the control and records no start-up
                        // timing.
                        this.UnloadControl();
                        break;
                }

                if (logEvent && !_isStartupTimingNotified)
                {
                    // The timing label reflects the connection state at the moment of logging:
                    // NoDetailAvailable when online, NoBelreVoConnection when offline.
                    ContextManagerBase.UpdateStartUpTiming(contextManager.HasOnlineConnection ? "NoDetailAvailable" : "NoBelreVoConnection", "", "");
                    _isStartupTimingNotified = true;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Refreshes the view model based on belrevo connection
        /// </summary>
        /// <param name="isConnected"></param>
        /// <param name="isCorrectView">False when no comment object was found.</param>
        private void RefreshViewModel(bool isConnected, bool isCorrectView = true)
        {
            // The view model can be null after disposal or a replaced DataContext, so refresh is
            // skipped.
            if (this.StatusMessageInfo != null)
            {
                this.StatusMessageInfo.Refresh(isConnected, isCorrectView);
            }
        }

        /// <summary>
        /// Dispose control.
        /// </summary>
        public override void Dispose()
        {
            try
            {
                // The base is disposed first; if it throws, the view model is not disposed and the
                // error is only logged.
                base.Dispose();

                if (this.StatusMessageInfo != null)
                {
                    this.StatusMessageInfo.Dispose();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Status message control view model.
        /// </summary>
        private StatusMessageControlViewModel StatusMessageInfo
        {
            get { return this.DataContext as StatusMessageControlViewModel; }
            set { this.DataContext = value; }
        }
    }
}
