/*
 * Loads the Outlook main tab's feature list, HTML report states and standard panel information
 * from ServiceManager on a background task. It then stores them and raises Initialized on the
 * caller's synchronization context. IsInitialized is true only when all three values arrived; a
 * failed fetch leaves them null, and Initialized is still raised, carrying false. InitializeAsync
 * does nothing once loading has succeeded.
 */
using System;
using System.Threading.Tasks;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.OutlookMain
{
    public class OutlookMainController
    {
        private OutlookStandardPanelInfo _standardPanelInfo;
        private Features _features;
        private ReportStates _reportStates;

        public event EventHandler<InitializationEventArgs> Initialized;

        public bool IsInitialized => _features != null && _reportStates != null && _standardPanelInfo != null;

        public OutlookStandardPanelInfo StandardPanelInfo => _standardPanelInfo;

        public Features AvailableFeatures => _features;

        public ReportStates AvailableReportStates => _reportStates;

        public void InitializeAsync()
        {
            if (IsInitialized) return;

            Func<FetchResult> fetchDataFunc = () =>
            {
                var fetchResult = new FetchResult();
                try
                {
                    var availableFeatures = ServiceManager.GetOutlookMainTabInfo();
                    var preFetchedReports = new ReportStates();

                    // Report states already known to the current service info are added first;
                    // Features then lists the codes still unavailable, and only those are
                    // requested from the server and added to the same collection.
                    foreach (var reportCode in ServiceManager.CurrentServiceInfo.HtmlReportStates.Keys)
                    {
                        preFetchedReports.Add(reportCode, new ReportState(ServiceManager.CurrentServiceInfo.HtmlReportStates[reportCode]));
                    }

                    var features = new Features(availableFeatures.Features, preFetchedReports);

                    //check for report state availabilities 
                    if (features.UnavailableReportStates != null && features.UnavailableReportStates.Count > 0)
                    {
                        var reportStateResponse = ServiceManager.GetHtmlReportInfo(new HtmlReportInfoServiceArgs(features.UnavailableReportStates));
                        if (reportStateResponse != null && reportStateResponse.ReportInfo != null)
                        {
                            foreach (var reportCode in reportStateResponse.ReportInfo.Keys)
                            {
                                preFetchedReports.Add(reportCode, new ReportState(reportStateResponse.ReportInfo[reportCode]));
                            }
                        }
                    }

                    //get standard panel info
                    var standardPanelInfo = ServiceManager.GetOutlookStandardPanelInfo();

                    // The results are assigned only after every fetch has succeeded, so an
                    // exception above leaves all three null and IsInitialized false.
                    fetchResult.AvailableReportStates = preFetchedReports;
                    fetchResult.AvailableFeatures = features;
                    fetchResult.StandardPanelInfo = standardPanelInfo;
                    
                    var bounceBackFeature = features.Fetch("Bounce Back");
                    
                    // Bounce back is ignored unless the Bounce Back feature exists and is enabled.
                    Globals.IgnoreBounceBack = (bounceBackFeature == null || !bounceBackFeature.IsEnabled);
                }
                catch (Exception ex)
                {
                    TPLogger.Error(ex);
                }
                return fetchResult;
            };

            Action<Task<FetchResult>> finishInitAction = (Task<FetchResult> task) =>
            {
                try
                {
                    // The continuation also runs when the task faulted or was canceled; only a
                    // completed task's result is copied into the fields.
                    if (task.Status == TaskStatus.RanToCompletion)
                    {
                        var fetchResult = task.Result;
                        if (fetchResult != null)
                        {
                            _reportStates = fetchResult.AvailableReportStates;
                            _features = fetchResult.AvailableFeatures;
                            _standardPanelInfo = fetchResult.StandardPanelInfo;
                        }
                    }
                    Initialized?.Invoke(this, new InitializationEventArgs(IsInitialized));
                }
                catch (Exception ex)
                {
                    TPLogger.Error(ex);
                }
            };

            // FromCurrentSynchronizationContext throws when the calling thread has no
            // synchronization context, so that is validated first; the continuation then runs on
            // the calling thread, where the fields and event handlers are used.
            ThreadUtils.ValidateCurrentSynchronizationContext();

            // The task is created unstarted, so the continuation is registered before any work
            // begins.
            var t = new Task<FetchResult>(fetchDataFunc);
            t.ContinueWith(finishInitAction, TaskScheduler.FromCurrentSynchronizationContext());
            t.Start();
        }

        /// <summary>
        /// Carries whether the controller counted as initialized at the moment Initialized was
        /// raised.
        /// </summary>
        public class InitializationEventArgs : EventArgs
        {
            public bool Initialized { get; set; }

            public InitializationEventArgs(bool initialized)
            {
                Initialized = initialized;
            }
        }

        /// <summary>
        /// Carries the three fetched values from the background task to the continuation.
        /// </summary>
        private class FetchResult
        {
            public OutlookStandardPanelInfo StandardPanelInfo { get; set; }

            public Features AvailableFeatures { get; set; }

            public ReportStates AvailableReportStates { get; set; }
        }
    }
}
