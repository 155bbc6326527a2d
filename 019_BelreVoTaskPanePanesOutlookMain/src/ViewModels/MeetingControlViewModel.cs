using System;
using System.Collections.Generic;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Panes.OutlookMain.Utilities;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions;


namespace BelreVo.TaskPane.Panes.OutlookMain.ViewModels
{
    /// <summary>
    /// Panel view model for meeting research; it shows its report only when the selected item's
    /// context flags allow it, and it loads its report state once from the container's
    /// configuration.
    /// </summary>
    internal class MeetingControlViewModel : PanelForOutlookMainViewModel
    {
        /// <summary>
        /// Stays null until LoadReportState finds an enabled "Meetings" feature, so every reader
        /// has to handle null.
        /// </summary>
        private Dictionary<string, object> _reportState = null;

        

        /// <summary>
        /// The SIO host description is just the report title, so setting it raises the ReportTitle
        /// change notification.
        /// </summary>
        public override string SioHostDescription
        {
            get
            {
                return ReportTitle;
            }
            set
            {
                ReportTitle = value;
            }
        }

        public override ISioClient SioClient
        {
            get
            {
                return _meetingJavaScriptExtension;
            }
        }

        /// <summary>
        /// Gives the page ID from the report state's "OA_PAGE_ID" entry, falling back to the main
        /// report page when the entry is missing or can't be converted.
        /// </summary>
        public override int OAPageID
        {
            get
            {
                // Default to the main report page in case we fail to get the correct page
                int pageId = 17466;
                try {
                    // Any conversion failure, such as a non-numeric value or an overflow, is
                    // swallowed and the default page ID is kept.
                    if (_reportState != null && ReportState.ContainsKey("OA_PAGE_ID"))
                        pageId = Convert.ToInt32(_reportState["OA_PAGE_ID"]);
                } catch { }
                return pageId;
            }
        }

        public bool NoticeEnabled
        {
            get;
            set;
        }
        public string Notice
        {
            get;
            set;
        }
        private readonly ContextManager _contextManager;

        private MeetingJavaScriptExtension _meetingJavaScriptExtension;

        private string _reportTitle;
        public string ReportTitle
        {
            get
            {
                return _reportTitle;
            }
            set
            {
                _reportTitle = value;
                OnPropertyChanged("ReportTitle");
            }
        }
        private bool _reportVisible;
        public bool ReportVisible
        {
            get
            {
                return _reportVisible;
            }
            set
            {
                // Returning on an unchanged value avoids raising a notification every time the
                // selection changes.
                if (_reportVisible == value)
                {
                    return;
                }
                _reportVisible = value;
                OnPropertyChanged("ReportVisible");
            }
        }

        public Dictionary<string, object> ReportState
        {
            get
            {
                return _reportState;
            }
            set
            {
                _reportState = value;
                OnPropertyChanged("ReportState");
            }
        }

        public HtmlReportJavaScriptExtension ReportJavaScriptExtension
        {
            get
            {
                return _meetingJavaScriptExtension;
            }
        }

        internal MeetingControlViewModel(OutlookMainViewModel container) : base(container)
        {
            // This instance is also disposed in OnDispose, so it is treated as owned by this view
            // model.
            _contextManager = ContextManager.GetInstance();
            _contextManager.SelectionPropsChangedHandler += ContextManager_SelectionPropsChanged;

            _reportVisible = false;

            // Visibility is synced before the extension is created, so ReportVisible already
            // matches the current selection when the extension is built.
            SyncUserInterfaceWithContext();

            _meetingJavaScriptExtension = new MeetingJavaScriptExtension(this);
        }
        protected override void Init()
        {
            // We Initialize this when app visible
            // Issue: SIO Darkpy issue with app not visible on first startup
            // This happens if the configuration was not loaded when we attempt to do LoadReportState
            // at startup. We've seen scenarios where this happens with large scale adoptions where the
            // when configuration load takes more time since the service response at times is delayed
            // under heavy load. Deferring it to when sidebar is visible helps circumvent this issue
            // where assume the data is loaded because the configuration service response would have
            // been returned by the time our panel is visible.
            try
            {
                // ApplicationIdle priority runs the load after pending dispatcher work, which
                // gives the configuration time to arrive.
                SidebarUtilities.InvokeOnDispatcher(LoadReportState, System.Windows.Threading.DispatcherPriority.ApplicationIdle);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void LoadReportState()
        {
            try
            {
                // Guards against repeated dispatcher invocations; Inited is only set once the load
                // finishes without throwing.
                if (Inited)
                {
                    return; // Only do this step once
                }
                Feature mFeature = Container.AvailableFeatures.Fetch("Meetings");
                // When the feature is missing or disabled, ReportState stays null, but Inited is
                // still set and the load is never retried.
                if (mFeature != null && mFeature.IsEnabled)
                {
                    this.ReportState = Container.AvailableReportStates.Fetch(mFeature.DependentReport);
                }
                Inited = true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Identify any component that will be displayed in this panel regardless of its visibility
        /// </summary>
        /// <param name="props">Context Props of selected item</param>
        /// <returns></returns>
        public static bool WillDisplayComponents(ContextItemProperties props)
        {
            // Any changes to this method MUST ensure CanShowRecurringMeeting(...) logic is in-sync
            ContextItemProperties completeOrExistingContext = ContextItemProperties.HasResearchData;
            // Flag test: every bit in the mask must be present in props, not just any one of them.
            bool willDisplay = (props &  completeOrExistingContext) == completeOrExistingContext;

            if (!willDisplay)
            {
                completeOrExistingContext = ContextItemProperties.SubjectOfRequestDataAdditionRequest;
                willDisplay = (props & completeOrExistingContext) == completeOrExistingContext;
            }

            if (!willDisplay)
            {
                // An unsaved item being edited that can take research data needs all three flags
                // set together.
                ContextItemProperties inProcessContext = ContextItemProperties.CanAddResearchData | 
                    ContextItemProperties.IsSubjectOfEditor | ContextItemProperties.IsUnsaved;
                willDisplay = (props & inProcessContext) == inProcessContext;
            }

            return willDisplay;
        }

        private void SyncUserInterfaceWithContext()
        {
           
            ContextItemProperties selectedItemProperties = _contextManager.CurrentSelectedItemProperties;

            ReportVisible = WillDisplayComponents(selectedItemProperties);
        }

        private void ContextManager_SelectionPropsChanged(object sender, EventArgs e)
        {
            SyncUserInterfaceWithContext();
        }

        /// <summary>
        /// The extension is disposed first, and the selection handler is detached before the
        /// context manager is disposed so no further callbacks arrive.
        /// </summary>
        protected override void OnDispose()
        {
            if (_meetingJavaScriptExtension != null)
            {
                _meetingJavaScriptExtension.Dispose();
                _meetingJavaScriptExtension = null;
            }

            if (_contextManager != null)
            {
                _contextManager.SelectionPropsChangedHandler -= ContextManager_SelectionPropsChanged;
                _contextManager.Dispose();
            }
        }
    }
}
