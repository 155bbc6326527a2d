/*
 * Runs calendar subscription updates in batches inside Outlook: each batch holds one sync or reset
 * process per subscription id, and the processes run one after another. A batch is started by
 * public calls, by folder sync completion reports, or by a one-shot startup timer. Finding the
 * calendar window and reading the ids runs on a worker task, and the batch is built from those
 * ids. Each process's stage-changed event records history and launches the next unstarted process.
 * Progress is shown in a progress meter or a tray notification icon, and a failure ends in an
 * error balloon. Shared state is guarded by _thisLock, and the single instance is
 * reference-counted through GetInstance and Dispose.
 */
using BelreVo.Chronos.Services.Component;
using BelreVo.Chronos.Services.Properties;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.OfficeProgressMeter;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Utilities.OfficeProgressMeter;
using System.Timers;

namespace BelreVo.Chronos.Services.Sync
{
    // Main service for calendar synchronisation.
    // One instance of this service exists per instance of Outlook.
    public partial class SyncService : IProcessContextProvider, IDisposable
    {
        #region Registry

        /// <summary>
        /// Registry path used by the sidebar for certain settings.
        /// </summary>
        private const string OutlookSidebarSettingRegistryPath = @"Sidebar\Settings\Outlook";

        /// <summary>
        /// Registry name used by the sidebar to show or hide the Sidebar.NotificationIcon.
        /// </summary>
        private const string OutlookSidebarSettingNotificationRegistryName = @"NotificationIcon";

        #endregion Registry

        #region Constants

        /// <summary>
        /// Time in milliseconds, 6000 ms or 6 seconds, that an error balloon stays up before the
        /// one-shot timer in LaunchNotificationIconError shuts the notification icon down.
        /// </summary>
        private const int DelayNotificationIconShutdown = 6000;
        #endregion Constants

        #region Fields
        /// <summary>
        /// Guards the batch dictionary, the current process, the icon, the progress meter, both
        /// timers and the listening flag. The subscription manager is locked separately, on the
        /// manager object itself.
        /// </summary>
        private readonly object _thisLock;
        private readonly ChronosContext _context;

        // Singleton
        private static SyncService _syncService;
        /// <summary>
        /// Counts GetInstance calls not yet matched by Dispose; OnDispose runs when it falls back
        /// to zero.
        /// </summary>
        private static int _refCount;

        /// <summary>
        /// Shared manager for the same context; it is the source of Subscription objects and the
        /// place where history entries are recorded.
        /// </summary>
        private readonly SubscriptionManager _subscriptionManager;

        /// <summary>
        /// The current batch, keyed by subscription id with one process per id. It is cleared and
        /// refilled whenever a new batch is built, so the failure properties only reflect the
        /// latest batch.
        /// </summary>
        private readonly IDictionary<int, CalendarUpdateProcess> _updateProcesses;
        /// <summary>
        /// The process whose StageChanged and ProgressUpdated events are wired to this service;
        /// LaunchPendingProcesses detaches and disposes it before moving to the next one.
        /// </summary>
        private CalendarUpdateProcess _currentUpdateProcess;

        /// <summary>
        /// Display mode of the running batch, read when a process is launched and when the batch
        /// ends; NotificationIcon_ShowProgressRequested can switch it to ProgressBar mid-batch.
        /// </summary>
        private SyncServiceDisplayMode _displayMode;

        /// <summary>
        /// One source is shared by every process of a batch and exposed through
        /// ProcessCancellationTokenSource; it is only replaced when it is null or already
        /// cancelled.
        /// </summary>
        private CancellationTokenSource _cancellationTokenSource;
        private ProgressMeter _progressMeter;
        private SyncNotificationIcon _notificationIcon;
        private SubscriptionNotificationIcon _subNotificationIcon;
        /// <summary>
        /// One-shot startup delay; while it is enabled, folder sync reports are ignored.
        /// </summary>
        private System.Timers.Timer _delayedSyncTimer;
        /// <summary>
        /// One-shot timer that shuts the notification icon after an error balloon; it is rebuilt
        /// for each balloon.
        /// </summary>
        private System.Timers.Timer _extendNotificationIconTimer;

        /// <summary>
        /// Set by StartFolderSyncListener and cleared by ShutdownFolderSyncListener;
        /// Application_FolderSyncCompleted acts only while it is true.
        /// </summary>
        private bool _isListeningForFolderSync;
        /// <summary>
        /// Stays null until the startup delay timer has fired once; after that,
        /// StartFolderSyncListener never arms the delay again.
        /// </summary>
        private DateTime? _lastFolderSyncTime;

        /// <summary>
        /// Created only in the notification icon modes and handed to the running process as
        /// AppIdleMonitor; it is disposed when the next process is launched or when the view
        /// switches to the progress bar.
        /// </summary>
        private IdleMonitor _idleMonitor;

        #endregion Fields

        #region Events
        /// <summary>
        /// Raised on the UI task scheduler when a process of the batch starts.
        /// </summary>
        public event EventHandler<SubscriptionUpdateStartArgs> SubscriptionUpdateStarted;

        /// <summary>
        /// Raised on the UI task scheduler when a process reaches Errored, Cancelled or Completed.
        /// </summary>
        public event EventHandler<SubscriptionUpdateCompleteArgs> SubscriptionUpdateCompleted;

        #endregion

        #region Properties
        /// <summary>
        /// True from InitDelayedSyncTimer until the timer elapses or is shut down. Because
        /// AutoReset is false, the timer turns Enabled off by itself after its single elapse.
        /// </summary>
        private bool IsDelayedSyncTimerRunning
        {
            get
            {
                bool timerRunning;
                lock (_thisLock)
                {
                    timerRunning = _delayedSyncTimer != null && _delayedSyncTimer.Enabled;
                }
                return timerRunning;
            }
        }

        public bool IsListeningForFolderSync
        {
            get
            {
                bool listening;
                lock (_thisLock)
                {
                    listening = _isListeningForFolderSync;
                }
                return listening;
            }
        }

        /// <summary>
        /// True while any process of the batch reports IsRunning; Start and the
        /// StartSync/StartClear methods use it to refuse a second batch.
        /// </summary>
        public bool IsRunning
        {
            get
            {
                bool isRunning = false;
                lock (_thisLock)
                {
                    if (_updateProcesses != null)
                    {
                        foreach (CalendarUpdateProcess updateProcess in _updateProcesses.Values)
                        {
                            if (updateProcess.IsRunning)
                            {
                                isRunning = true;
                                break;
                            }
                        }
                    }
                }
                return isRunning;
            }
        }

        /// <summary>
        /// A cancelled process counts as failed just as an errored one does; EndPendingProcesses
        /// uses this to decide whether to show the error balloon.
        /// </summary>
        public bool HasFailed
        {
            get
            {
                bool hasFailed = false;
                lock (_thisLock)
                {
                    if (_updateProcesses != null)
                    {
                        foreach (CalendarUpdateProcess updateProcess in _updateProcesses.Values)
                        {
                            if (updateProcess.ProcessInfo.Stage == CalendarUpdateProcessStage.Errored || updateProcess.ProcessInfo.Stage == CalendarUpdateProcessStage.Cancelled)
                            {
                                hasFailed = true;
                                break;
                            }
                        }
                    }
                }
                return hasFailed;
            }
        }

        public string ShowCalendarReportSyvarelLink
        {
            get
            {
                const string syvarelUniqueId = "Calendar";
                var syvarelLink = new System.Text.StringBuilder($"syvarel://Outlook/Sidebar/ShowReport?report={syvarelUniqueId}");
                lock (_thisLock)
                {
                    // Set the operation type info only for the first balloon error instance.
                    if (_updateProcesses != null)
                    {
                        foreach (CalendarUpdateProcess updateProcess in _updateProcesses.Values)
                        {
                            if (updateProcess.ProcessInfo.Stage == CalendarUpdateProcessStage.Errored || updateProcess.ProcessInfo.Stage == CalendarUpdateProcessStage.Cancelled)
                            {
                                // Add this as an anchor tag.
                                return syvarelLink.Append("#" + updateProcess.SubscriptionType).ToString();
                            }
                        }
                    }

                    return syvarelLink.ToString();
                }
            }
        }

        /// <summary>
        /// Distinct types of the failed or cancelled processes, joined with " and ". Two failed
        /// types A and B give "A and B"; no failure gives an empty string.
        /// </summary>
        public string FailedSubscriptionTypes
        {
            get
            {
                var failedSubscriptionTypeSet = new HashSet<string>();
                lock (_thisLock)
                {
                    if (_updateProcesses != null)
                    {
                        foreach (CalendarUpdateProcess updateProcess in _updateProcesses.Values)
                        {
                            if (updateProcess.ProcessInfo.Stage == CalendarUpdateProcessStage.Errored || updateProcess.ProcessInfo.Stage == CalendarUpdateProcessStage.Cancelled)
                            {
                                failedSubscriptionTypeSet.Add(updateProcess.SubscriptionType);
                            }
                        }
                    }
                }
                return string.Join(" and ", failedSubscriptionTypeSet);
            }
        }

        /// <summary>
        /// Distinct names of failed or cancelled calendars; a process with a null CalendarName is
        /// shown with the CalendarNameNotFound resource text.
        /// </summary>
        public string FailedCalendarNames
        {
            get
            {
                var calendarNameSet = new HashSet<string>();
                lock (_thisLock)
                {
                    if (_updateProcesses != null)
                    {
                        foreach (CalendarUpdateProcess updateProcess in _updateProcesses.Values)
                        {
                            if (updateProcess.ProcessInfo.Stage == CalendarUpdateProcessStage.Errored || updateProcess.ProcessInfo.Stage == CalendarUpdateProcessStage.Cancelled)
                            {
                                calendarNameSet.Add(updateProcess.CalendarName ?? Resources.CalendarNameNotFound);
                            }
                        }
                    }
                }

                string calendars = string.Join(", ", calendarNameSet);

                // Replace the last comma with an `and` when there are more than one subsciptions.
                var lastCommaIndex = calendars.LastIndexOf(", ", StringComparison.Ordinal);
                if (lastCommaIndex != -1)
                {
                    calendars = calendars.Remove(lastCommaIndex, ", ".Length).Insert(lastCommaIndex, " and ");
                }
                return calendars;
            }
        }

        /// <summary>
        /// The registry is read on every access. A missing value counts as enabled; otherwise only
        /// the exact ordinal string "True" enables the icon.
        /// </summary>
        public bool IsNotificationIconEnabled => !RegistryHelper.RegistrySettingExists(OutlookSidebarSettingRegistryPath, OutlookSidebarSettingNotificationRegistryName) ||
                                                 "True" == RegistryHelper.GetRegistryStringSetting(OutlookSidebarSettingRegistryPath, OutlookSidebarSettingNotificationRegistryName);
        public ChronosOutlookApplication Application => _context.Application;
        public OfficeAppInfo AppInfo => _context.AppInfo;
        public TaskScheduler UiTaskScheduler => _context.UiTaskScheduler;
        public TaskScheduler NonUiTaskScheduler => _context.NonUiTaskScheduler;
        /// <summary>
        /// Hands processes the batch's current source, so a cancel from the bar, the icon or Stop
        /// reaches whichever process is running.
        /// </summary>
        public CancellationTokenSource ProcessCancellationTokenSource => _cancellationTokenSource;

        #endregion Properties

        #region Singleton

        /// <summary>
        /// Every call counts one reference, which one Dispose releases. The first call with a
        /// context that has both CoiDirectorInternal and Application creates the shared instance.
        /// Later calls return that instance whatever context they pass, and calls made before it
        /// exists with an incomplete context return null.
        /// </summary>
        internal static SyncService GetInstance(ChronosContext context)
        {
            _refCount++;
            if (_syncService != null) return _syncService;
            
            if (context == null || context.CoiDirectorInternal == null || context.Application == null) return null;
            _syncService = new SyncService(context);
            return _syncService;
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Subscribes to folder sync completion right away, but the handler does nothing until
        /// StartFolderSyncListener sets the listening flag.
        /// </summary>
        protected SyncService(ChronosContext context)
        {
            _thisLock = new object();
            _context = context;
            _context.Application.FolderSyncCompleted += Application_FolderSyncCompleted;
            _cancellationTokenSource = null;

            _subscriptionManager = SubscriptionManager.GetInstance(context);

            _updateProcesses = new Dictionary<int, CalendarUpdateProcess>();

            _delayedSyncTimer = null;
        }
        #endregion Constructor

        #region Public Methods

        /// <summary>
        /// Load the calendar data from the file into the object
        /// </summary>
        /// <returns></returns>
        private IList<int> CheckForSubscriptions()
        {
            // Waits for a visible calendar list window, then returns a snapshot of the
            // subscription ids. It returns null if no window appears or no subscription exists. It
            // blocks its thread for up to 10 × 500 = 5000 ms, so callers run it on a worker task.
            const int maxAttemptNb = 10;
            const int waitTimeBetweenAttemptsInMs = 500;
            int attemptNb;

            for (attemptNb = 0; attemptNb < maxAttemptNb; attemptNb++)
            {
                OutlookWindowRef ref1 = OutlookWindowDetector.GetActiveWindow(WantedComponent.Calendar, WantedSubComponent.List);
                if (ref1 != null && WinApi.IsWindowVisible(ref1.Handle))
                {
                    break;
                }

                Thread.Sleep(waitTimeBetweenAttemptsInMs);
            }

            // attemptNb reaches 10 only when the loop ran out without finding a visible window.
            if (attemptNb >= maxAttemptNb) return null;

            // Loading and reading keys under the manager lock keeps them from interleaving with
            // the history writes made in UpdateProcessStageUpdated.
            lock (_subscriptionManager)
            {
                _subscriptionManager.Load();
                if (_subscriptionManager.Subscriptions == null || _subscriptionManager.Subscriptions.Count <= 0) return null;
                
                // A copy is returned, so the batch is not affected by later changes to the
                // manager's dictionary.
                return new List<int>(_subscriptionManager.Subscriptions.Keys);
            }
        }

        /// <summary>
        /// Builds a batch of Reset processes for the given ids, replacing any previous batch, and
        /// starts the first one. A null or empty list does nothing.
        /// </summary>
        private void ClearSubscriptionEntries(IList<int> subscriptionIds, SyncServiceDisplayMode displayMode)
        {
            if (subscriptionIds == null || subscriptionIds.Count < 1) return;

            lock (_subscriptionManager)
            {
                _updateProcesses.Clear();
                foreach (int id in subscriptionIds)
                {
                    Subscription subscription = _subscriptionManager.Subscriptions[id];
                    var process = new CalendarUpdateProcess(this, subscription, CalendarUpdateProcessOperation.Reset, displayMode);
                    _updateProcesses.Add(id, process);
                }
            }

            // The mode must be set before LaunchPendingProcesses, which reads it to choose the
            // display.
            _displayMode = displayMode;
            LaunchPendingProcesses();
        }

        /// <summary>
        /// As ClearSubscriptionEntries, with one Sync process per id: replaces the whole batch and
        /// starts the first one. A null or empty list (no subscription, or no calendar window) does
        /// nothing.
        /// </summary>
        private void SyncSubscriptions(IList<int> subscriptionIds, SyncServiceDisplayMode displayMode)
        {
            if (subscriptionIds == null || subscriptionIds.Count < 1) return;

            lock (_subscriptionManager)
            {
                _updateProcesses.Clear();
                foreach (int id in subscriptionIds)
                {
                    Subscription subscription = _subscriptionManager.Subscriptions[id];
                    var process = new CalendarUpdateProcess(this, subscription, CalendarUpdateProcessOperation.Sync, displayMode);
                    _updateProcesses.Add(id, process);
                }
            }

            _displayMode = displayMode;
            LaunchPendingProcesses();
        }

        /// <summary>
        /// Once the progress bar of a failed batch has closed, the failure is shown in a balloon of
        /// the notification icon, which shuts down on its own.
        /// </summary>
        private void DelayedHideOutlookProgressBarInitialization()
        {
            // The icon is created first because LaunchNotificationIconError shows its balloon on
            // _notificationIcon.
            LaunchNotificationIcon();
            LaunchNotificationIconError(Resources.SyncFailedErrorMessage);
        }

        /// <summary>
        /// Launch a calendar update process if a calendar has not been updated yet.
        /// </summary>
        /// <returns></returns>
        private bool LaunchPendingProcesses()
        {
            // Starts the first unstarted process of the batch and returns true. It is called once
            // to begin a batch and again from UpdateProcessStageUpdated after each process ends.
            // When none is left it ends the batch display and returns false; an empty or null
            // batch returns false without touching the display.
            lock (_thisLock)
            {
                if (_updateProcesses == null || _updateProcesses.Count < 1)
                {
                    return false;
                }
                // The monitor belonged to the previous process; a new one is made below only in
                // the notification icon modes.
                if (_idleMonitor != null)
                {
                    _idleMonitor.Dispose();
                }

                // The using block disposes the previous process when it ends; a null process is
                // allowed. Its handlers are detached first so a late event cannot reach this
                // service.
                using (_currentUpdateProcess)
                {
                    if (_currentUpdateProcess != null)
                    {
                        _currentUpdateProcess.ProgressUpdated -= UpdateProcess_ProgressUpdated;
                        _currentUpdateProcess.StageChanged -= UpdateProcessStageUpdated;
                    }
                }

                // Go through all the subscriptions to find the first one that hasn't yet been started.
                var subscriptionId = -1;
                // A process counts as taken once started, so each call moves one step down the
                // batch.
                foreach (int id in _updateProcesses.Keys)
                {
                    if (!_updateProcesses[id].HasBeenStarted)
                    {
                        subscriptionId = id;
                        break;
                    }
                }

                // There's at least one subscription to sync.
                if (subscriptionId >= 0)
                {
                    // Reset the cancellation token source in case the previous subscription cancelled the sync and not the user.
                    if (_cancellationTokenSource == null || _cancellationTokenSource.IsCancellationRequested)
                    {
                        _cancellationTokenSource = new CancellationTokenSource();
                    }

                    CalendarUpdateProcess currentProcess = _updateProcesses[subscriptionId];
                    // Handlers are attached before Start so no stage change of the new process is
                    // missed.
                    currentProcess.StageChanged += UpdateProcessStageUpdated;
                    currentProcess.ProgressUpdated += UpdateProcess_ProgressUpdated;

                    // Add idle monitor in the progress updated part: only available in modes other than ProgressBar
                    if (_displayMode != SyncServiceDisplayMode.ProgressBar)
                    {
                        // Once first process stage is completed i.e process action list, schedule idle monitor.
                        OutlookWindowRef outlookExplorerRef = OutlookWindowDetector.GetActiveWindow(WantedComponent.None, WantedSubComponent.List);
                        if (outlookExplorerRef != null)
                        {
                            // If no explorer window is found, no monitor is made and the process
                            // runs without AppIdleMonitor.
                            _idleMonitor = new IdleMonitor(outlookExplorerRef.Handle, UiTaskScheduler);
                            currentProcess.AppIdleMonitor = _idleMonitor;
                        }
                    }

                    _currentUpdateProcess = currentProcess;
                    _currentUpdateProcess.Start();
                    // ProcessInfo is read here and captured by the task, and the event is then
                    // raised on the UI scheduler.
                    if (SubscriptionUpdateStarted != null)
                    {
                        CalendarUpdateProcessInfo processInfo = currentProcess.ProcessInfo;
                        Task task = new Task(() =>
                        {
                            SubscriptionUpdateStartArgs startArgs = new SubscriptionUpdateStartArgs(processInfo.StartTime, processInfo.SubscriptionId, processInfo.Operation);
                            OnSubscriptionUpdateStarted(this, startArgs);
                        });
                        task.Start(UiTaskScheduler);

                    }
                    // The display is launched for every process, but the icon is only created once
                    // per batch; later calls just show the start balloon again in the balloon
                    // mode.
                    switch (_displayMode)
                    {
                        case SyncServiceDisplayMode.NotificationIcon:
                            LaunchNotificationIcon();
                            break;

                        case SyncServiceDisplayMode.NotificationIconWithBalloon:
                            LaunchNotificationIcon(true);
                            break;

                        case SyncServiceDisplayMode.ProgressBar:
                            LaunchProgressBar();
                            break;
                    }

                    return true;
                }
                
                // No unstarted process is left, so the batch is over and its display is closed or
                // switched to an error.
                EndPendingProcesses();
            }
            return false;
        }

        /// <summary>
        /// Closes the batch display according to _displayMode. In plain NotificationIcon mode the
        /// icon is shut even after a failure, while the balloon and progress bar modes end a failed
        /// batch with an error balloon.
        /// </summary>
        private void EndPendingProcesses()
        {
            switch (_displayMode)
            {
                case SyncServiceDisplayMode.NotificationIcon:
                    ShutdownNotificationIcon();
                    break;

                case SyncServiceDisplayMode.NotificationIconWithBalloon:
                    // Since the progress bar is headless when the notification icon is chosen, API calls need to be made to cancel the whole sync at once.
                    // There is no way to show a cancelled state in the notification icon, so the sync will fail instead.
                    if (HasFailed)
                    {
                        // The icon stays up with the error balloon; the 6-second timer started
                        // there shuts it down.
                        LaunchNotificationIconError(Resources.SyncFailedErrorMessage);
                    }
                    else
                    {
                        ShutdownNotificationIcon();
                    }
                    break;

                case SyncServiceDisplayMode.ProgressBar:
                    // The bar closes first, then a queued UI task opens the icon and shows the
                    // failure in its balloon.
                    ShutdownProgressBar();
                    if (HasFailed)
                    {
                        var hiddenOutlookBalloonTimer = new Task(DelayedHideOutlookProgressBarInitialization);
                        hiddenOutlookBalloonTimer.Start(UiTaskScheduler);
                    }
                    break;
            }
        }

        /// <summary>
        /// Creates the icon only once. If it already exists, a call asking for a balloon only shows
        /// the start balloon on the UI scheduler, and a call without one does nothing.
        /// </summary>
        private void LaunchNotificationIcon(bool showBalloon = false)
        {
            lock (_thisLock)
            {
                if (_notificationIcon != null)
                {
                    if (showBalloon)
                    {
                        var task = new Task(delegate
                                                {
                                                    // showing the balloon also starts the notification icon up.
                                                    lock (_thisLock)
                                                    {
                                                        _notificationIcon.ShowBalloonTip(Resources.ChronosStartBalloonTipText);
                                                    }
                                                });
                        task.Start(UiTaskScheduler);
                    }
                    return;
                }

                // The icon's show-progress, settings and cancel requests are routed to the
                // handlers below; ShutdownNotificationIcon detaches all three.
                _notificationIcon = new SyncNotificationIcon(_context.CoiDirectorInternal);
                _notificationIcon.ShowProgressRequested += NotificationIcon_ShowProgressRequested;
                _notificationIcon.SettingsRequested += NotificationIcon_SettingsRequested;
                _notificationIcon.CancelRequested += NotificationIcon_CancelRequested;

                // Wait to open and show notification icon
                var taskShowNotification = new Task(delegate
                {
                    lock (_thisLock)
                    {
                        _notificationIcon.Show();
                        if (showBalloon)
                        {
                            _notificationIcon.ShowBalloonTip(Resources.ChronosStartBalloonTipText);
                        }
                    }
                });
                taskShowNotification.Start(UiTaskScheduler);
                
            }
        }

        /// <summary>
        /// Shows the error balloon with the report link on the UI scheduler, then starts a 6000 ms
        /// one-shot timer whose elapse shuts the icon down.
        /// </summary>
        private void LaunchNotificationIconError(string errorMessage)
        {
            lock (_thisLock)
            {
                var task = new Task(delegate
                                        {
                                            lock (_thisLock)
                                            {
                                                // showing the balloon also starts the notification icon up.
                                                _notificationIcon.ShowBalloonError(errorMessage, ShowCalendarReportSyvarelLink);

                                                // resetting _extendNotificationIconTimer as a timer can run only once.
                                                _extendNotificationIconTimer =
                                                    new System.Timers.Timer(DelayNotificationIconShutdown);
                                                // System.Timers.Timer raises Elapsed on a
                                                // thread-pool thread; ShutdownNotificationIcon takes
                                                // the lock itself.
                                                _extendNotificationIconTimer.Elapsed += OnBalloonErrorTimeout;
                                                _extendNotificationIconTimer.AutoReset = false;
                                                _extendNotificationIconTimer.Start();
                                            }
                                        });
                task.Start(UiTaskScheduler);
            }
        }

        /// <summary>
        /// Detaches the icon's handlers, disposes the error timer and disposes the icon. A second
        /// call finds a null icon and does nothing.
        /// </summary>
        private void ShutdownNotificationIcon()
        {
            lock (_thisLock)
            {
                if (_notificationIcon != null)
                {
                    _notificationIcon.CancelRequested -= NotificationIcon_CancelRequested;
                    _notificationIcon.SettingsRequested -= NotificationIcon_SettingsRequested;
                    _notificationIcon.ShowProgressRequested -= NotificationIcon_ShowProgressRequested;

                    if (_extendNotificationIconTimer != null)
                    {
                        _extendNotificationIconTimer.Elapsed -= OnBalloonErrorTimeout;
                        _extendNotificationIconTimer.Dispose();
                        _extendNotificationIconTimer = null;
                    }


                    _notificationIcon.Dispose();
                    _notificationIcon = null;
                }
            }
        }

        /// <summary>
        /// Opens the progress meter as a child of the active Outlook window, reusing an existing
        /// meter object. With no window the bar is not shown and progress updates are dropped,
        /// because UpdateProgressBar returns while the meter is null.
        /// </summary>
        private void LaunchProgressBar()
        {
            lock (_thisLock)
            {
                OutlookWindowRef outlookCalendarRef = OutlookWindowDetector.GetActiveWindow(WantedComponent.None, WantedSubComponent.List);
                if (outlookCalendarRef == null)
                {
                    // Show on a debug level because we know this may be a valid case, e.g. when the set up is done in the background this api might not be ready yet.
                    // running this in the background would take a longer time so for now just disable the progress meter.
                    Log.Debug("Unable to get Window Ref for Outlook. ProgressMeter not started successfully");
                    return;
                }
                // If we don't already have a progress bar, create one
                if (_progressMeter == null)
                {
                    _progressMeter = new ProgressMeter();
                }

                // A failed start is only logged; the meter object is kept, so the next call tries
                // Start on it again.
                if (_progressMeter.Start(Resources.ProgressBarTitle, Resources.ChronosInitialising, false, (int)outlookCalendarRef.Handle, true) != PROGRESSMETER_RESULT.PROGRESSMETER_SUCCESSFUL)
                {
                    Log.Debug("ProgressMeter not started successfully");
                }
            }
        }

        /// <summary>
        /// A status alone goes to UpdateStatus, and a value goes to Update together with the
        /// status. A user cancel reported by the meter first cancels the batch's live token; the
        /// bar is only closed directly when no live token is left.
        /// </summary>
        private void UpdateProgressBar(string status = null, double? value = null)
        {
            lock (_thisLock)
            {
                // if the progress bar is not already running, return immediately
                if (_progressMeter == null) return;

                // if there is nothing to do, return immediately
                if (status == null && value == null) return;

                // update the progress bar.
                PROGRESSMETER_RESULT result;
                if (value == null)
                {
                    result = _progressMeter.UpdateStatus(status);
                }
                else
                {
                    // Values outside 0 to 100 are pinned to the nearest end, so 120.0 gives 100
                    // and -5.0 gives 0; values inside are truncated, so 42.7 gives 42.
                    var updateValue = (byte)value.Value;
                    if (value < 0.0)
                    {
                        updateValue = 0;
                    }
                    else if (value > 100.0)
                    {
                        updateValue = 100;
                    }
                    result = _progressMeter.Update(status, updateValue);
                }

                // if the user pressed cancel
                if (result != PROGRESSMETER_RESULT.PROGRESSMETER_USERCANCELLED) return;

                // Cancelling does not close the bar here; a second cancel, once the token is
                // already cancelled, closes it.
                if (_cancellationTokenSource != null && !_cancellationTokenSource.IsCancellationRequested)
                {
                    // Cancel the pending update process
                    _cancellationTokenSource.Cancel();
                }
                else
                {
                    ShutdownProgressBar();
                }
            }
        }

        /// <summary>
        /// Progress-only shortcut, as used by the percentage handlers.
        /// </summary>
        private void UpdateProgressBar(double value)
        {
            UpdateProgressBar(null, value);
        }

        /// <summary>
        /// Completes the meter and drops the reference, so the next LaunchProgressBar creates a new
        /// one. A failed Complete is only logged and the reference is still dropped.
        /// </summary>
        private void ShutdownProgressBar()
        {
            lock (_thisLock)
            {
                if (_progressMeter == null) return;

                if (_progressMeter.Complete(true) != PROGRESSMETER_RESULT.PROGRESSMETER_SUCCESSFUL)
                {
                    Log.Debug("Failed to Shutdown Progressmeter");
                }

                _progressMeter = null;
            }
        }

        /// <summary>
        /// Shows the already-running message in a message box on the UI scheduler. The switch has
        /// only a default branch, so every mode gets the same text.
        /// </summary>
        private void InformSyncRunning(SyncServiceDisplayMode displayMode)
        {
            var task = new Task(() =>
            {
                string statusMessage;
                switch (displayMode)
                {
                    default:
                        statusMessage = Resources.SyncAlreadyRunning;
                        break;
                }
                MessageBox.Show(statusMessage, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Information);
            });
            task.Start(UiTaskScheduler);
        }

        // Helper function to avoid statement duplication.
        private static string GetProcessStageLabel(CalendarUpdateProcessStage stage)
        {
            string progressBarMessage = null;
            switch (stage)
            {
                case CalendarUpdateProcessStage.FetchingData:
                    progressBarMessage = Resources.ChronosStageFetchingData;
                    break;

                case CalendarUpdateProcessStage.FetchingExisting:
                    progressBarMessage = Resources.ChronosStageFetchingExisting;
                    break;

                case CalendarUpdateProcessStage.BuildActionList:
                    progressBarMessage = Resources.ChronosStageBuildActionList;
                    break;

                case CalendarUpdateProcessStage.ProcessActionList:
                    progressBarMessage = Resources.ChronosStageProcessActionList;
                    break;
            }
            return progressBarMessage;
        }

        /// <summary>
        /// Starts listening for folder sync completions. The first sync can be delayed by the given time.
        /// </summary>
        public void StartFolderSyncListener(double initialStartSyncDelayInMs = 0)
        {
            // Repeat calls while already listening do nothing.
            if (IsListeningForFolderSync) return;

            // Create a timer that prevents an auto/background sync on outlook startup. The sync will only be launched after the delay.
            if (_lastFolderSyncTime == null && initialStartSyncDelayInMs > 0)
            {
                InitDelayedSyncTimer(initialStartSyncDelayInMs);
            }

            lock (_thisLock)
            {
                _isListeningForFolderSync = true;
            }

            // Turns on the folder sync completion notifications that raise
            // Application_FolderSyncCompleted.
            if (!Application.IsNotifyEnabled(ChronosOutlookApplicationEvent.FolderSyncCompletion))
            {
                Application.SetNotify(ChronosOutlookApplicationEvent.FolderSyncCompletion, true);
            }
        }

        /// <summary>
        /// Called on shutdown of outlook. Shuts down the delayed sync timer if running.
        /// </summary>
        public void ShutdownFolderSyncListener()
        {
            // The check keeps ShutdownDelayedSyncTimer from running on a null or already-fired
            // timer.
            if (IsDelayedSyncTimerRunning) ShutdownDelayedSyncTimer();

            lock (_thisLock)
            {
                _isListeningForFolderSync = false;
            }
            // when outlook shuts down, the API may still receive folder sync completion notifications. These notifications will be ignored by the event handler based on our flag.
        }

        /// <summary>
        /// Starts a sync of all subscriptions unless one is already running.
        /// </summary>
        public void Start(SyncServiceDisplayMode displayMode = SyncServiceDisplayMode.ProgressBar)
        {
            // A running batch is not replaced; the user is told instead.
            if (IsRunning)
            {
                InformSyncRunning(displayMode);
                return;
            }

            lock (_thisLock)
            {
                if (Application == null)
                {
                    OfficeLogger.Info("Outlook application object is not available.");
                    return;
                }

                // CheckForSubscriptions sleeps while it polls, so it runs on the default
                // scheduler. The continuation builds and starts the batch off the UI thread, and a
                // null result does nothing.
                var task = new Task<IList<int>>(CheckForSubscriptions);
                task.ContinueWith(delegate(Task<IList<int>> task1) { SyncSubscriptions(task1.Result, displayMode); });
                task.Start();
            }
        }

        /// <summary>
        /// Cancels the running sync and stops the folder sync notifications.
        /// </summary>
        public void Stop()
        {
            // Cancels the live token, or closes a bar left open when there is no token to cancel.
            // It then empties the batch and switches folder sync notifications off.
            lock (_thisLock)
            {
                if (_cancellationTokenSource != null && !_cancellationTokenSource.IsCancellationRequested)
                {
                    _cancellationTokenSource.Cancel();
                }
                else if (_progressMeter != null)
                {
                    ShutdownProgressBar();
                }

                // With the batch empty, IsRunning reads false and a later LaunchPendingProcesses
                // finds nothing to start.
                _updateProcesses.Clear();

                // If notifications are already off there is nothing more to do; otherwise they are
                // switched off on the UI scheduler, with a recheck inside the task.
                if (!Application.IsNotifyEnabled(ChronosOutlookApplicationEvent.FolderSyncCompletion)) return;

                var task = new Task(() =>
                {
                    if (Application.IsNotifyEnabled(ChronosOutlookApplicationEvent.FolderSyncCompletion))
                    {
                        Application.SetNotify(ChronosOutlookApplicationEvent.FolderSyncCompletion, false);
                    }
                });
                task.Start(UiTaskScheduler);
            }
        }

        /// <summary>
        /// Clears the entries of all subscriptions.
        /// </summary>
        public void Reset(SyncServiceDisplayMode displayMode = SyncServiceDisplayMode.ProgressBar)
        {
            // Same flow as Start, but it builds Reset processes, and unlike Start it does not
            // consult IsRunning.
            lock (_thisLock)
            {
                var task = new Task<IList<int>>(CheckForSubscriptions);
                task.ContinueWith(delegate(Task<IList<int>> task1) { ClearSubscriptionEntries(task1.Result, displayMode); });
                task.Start();
            }
        }

        public CalendarUpdateProcessInfo GetCurrentUpdateProcessInfo()
        {
            CalendarUpdateProcessInfo processInfo;
            lock (_thisLock)
            {
                // Null when there is no current process or it is no longer running.
                processInfo = _currentUpdateProcess != null && _currentUpdateProcess.IsRunning ? _currentUpdateProcess.ProcessInfo : null;
            }
            return processInfo;
        }

        /// <summary>
        /// Single-id form; it wraps the id in a list.
        /// </summary>
        public void StartClearSubscription(int subscriptionId, SyncServiceDisplayMode displayMode = SyncServiceDisplayMode.ProgressBar)
        {
            IList<int> subscriptionIds = new List<int>();
            subscriptionIds.Add(subscriptionId);
            StartClearSubscription(subscriptionIds, displayMode);
        }

        /// <summary>
        /// Clears the entries of the given subscriptions that still exist.
        /// </summary>
        public void StartClearSubscription(IList<int> subscriptionIds, SyncServiceDisplayMode displayMode = SyncServiceDisplayMode.ProgressBar)
        {
            // A running batch makes this return silently, without the message Start shows.
            if (IsRunning) return;

            lock (_thisLock)
            {
                // Ids no longer known to the manager are dropped; if none remain, no task is
                // started.
                IList<int> existingSubscriptionIds = new List<int>();
                foreach (int id in subscriptionIds)
                {
                    if (_subscriptionManager.Subscriptions.ContainsKey(id))
                    {
                        existingSubscriptionIds.Add(id);
                    }
                }

                if (existingSubscriptionIds.Count > 0)
                {
                    var task = new Task(() => ClearSubscriptionEntries(existingSubscriptionIds, displayMode));
                    task.Start();
                }
            }
        }

        /// <summary>
        /// Single-id form; it wraps the id in a list.
        /// </summary>
        public void StartSyncSubscription(int subscriptionId, SyncServiceDisplayMode displayMode = SyncServiceDisplayMode.ProgressBar)
        {
            IList<int> subscriptionIds = new List<int>();
            subscriptionIds.Add(subscriptionId);
            StartSyncSubscription(subscriptionIds, displayMode);
        }

        /// <summary>
        /// Syncs the given subscriptions that still exist.
        /// </summary>
        public void StartSyncSubscription(IList<int> subscriptionIds, SyncServiceDisplayMode displayMode = SyncServiceDisplayMode.ProgressBar)
        {
            // As with StartClearSubscription, a running batch makes this return silently.
            if (IsRunning) return;

            lock (_thisLock)
            {
                // Ids no longer known to the manager are dropped before the batch is built on a
                // worker task.
                IList<int> existingSubscriptionIds = new List<int>();
                foreach (int id in subscriptionIds)
                {
                    if (_subscriptionManager.Subscriptions.ContainsKey(id))
                    {
                        existingSubscriptionIds.Add(id);
                    }
                }

                if (existingSubscriptionIds.Count > 0)
                {
                    var task = new Task(() => SyncSubscriptions(existingSubscriptionIds, displayMode));
                    task.Start();
                }
            }
        }

        /// <summary>
        /// Starts the delayed sync timer and launches the handler.
        /// </summary>
        /// <param name="delayInMs">The delay that need to passes before the handler is called</param>
        private void InitDelayedSyncTimer(double delayInMs)
        {
            // AutoReset false makes the timer fire once, and IsDelayedSyncTimerRunning reads
            // Enabled to tell whether the delay is still pending.
            lock (_thisLock)
            {
                _delayedSyncTimer = new System.Timers.Timer(delayInMs);
                _delayedSyncTimer.Elapsed += DelayedSyncTimer_Tick;
                _delayedSyncTimer.AutoReset = false;
                _delayedSyncTimer.Start();
            }
        }

        /// <summary>
        /// Stops the delayed sync timer
        /// </summary>
        private void ShutdownDelayedSyncTimer()
        {
            // Dereferences the timer without a null check, so callers test
            // IsDelayedSyncTimerRunning first.
            lock (_thisLock)
            {
                _delayedSyncTimer.Elapsed -= DelayedSyncTimer_Tick;
                _delayedSyncTimer.Stop();
                _delayedSyncTimer.Dispose();
                _delayedSyncTimer = null;
            }
        }

        /// <summary>
        /// Posts a Sidebar.ProcessLink event carrying the report link through the CoiDirector
        /// channel; any exception is logged and swallowed.
        /// </summary>
        private void LaunchSidebarOnEventCalendarPage()
        {
            try
            {
                // The as-cast yields null when the created object lacks ICoiEvent, and then
                // nothing is posted.
                var coiEvent = new Interop.CoiEvent.CoiEventImplClass() as ICoiEvent;
                if (coiEvent != null)
                {
                    coiEvent.ActionID = "Sidebar.ProcessLink";
                    coiEvent.SetProperty("SidebarParam", ShowCalendarReportSyvarelLink);
                    _context.CoiDirectorInternal.PostCoiEvent(coiEvent);
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Triggered when an update process is started. Method publishes that event further so subscribers can be notified.
        /// </summary>
        /// <param name="sender">CalendarUpdateProcess</param>
        /// <param name="args">EventArgs</param>
        public void OnSubscriptionUpdateStarted(object sender, SubscriptionUpdateStartArgs args)
        {
            // LaunchPendingProcesses calls this on the UI scheduler, so subscribers are notified
            // on the UI thread.
            if (SubscriptionUpdateStarted != null)
            {
                SubscriptionUpdateStarted(sender, args);
            }
        }

        /// <summary>
        /// Triggered when an update process is completed. Method publishes that event further so subscribers can be notified.
        /// </summary>
        /// <param name="sender">CalendarUpdateProcess</param>
        /// <param name="args">EventArgs</param>
        public void OnSubscriptionUpdateCompleted(object sender, SubscriptionUpdateCompleteArgs args)
        {
            // UpdateProcessStageUpdated calls this on the UI scheduler once a process reaches a
            // final stage.
            if (SubscriptionUpdateCompleted != null)
            {
                SubscriptionUpdateCompleted(sender, args);
            }
        }


        /// <summary>
        /// After timeout of a balloon error, outlook should shutdown notification icon
        /// </summary>

        public void OnBalloonErrorTimeout(object sender, ElapsedEventArgs args)
        {
            // Runs on the timer's thread-pool thread once the 6-second error balloon period ends.
            ShutdownNotificationIcon();
        }

        /// <summary>
        /// Launches a sync of all subscriptions unless one is already running.
        /// </summary>
        private void DoLaunchSyncSubscriptions(SyncServiceDisplayMode displayMode)
        {
            // Same checks and flow as Start; the folder sync handler and the startup delay tick
            // use it.
            if (IsRunning)
            {
                InformSyncRunning(displayMode);
                return;
            }

            lock (_thisLock)
            {
                var task = new Task<IList<int>>(CheckForSubscriptions);
                task.ContinueWith(delegate(Task<IList<int>> task1) { SyncSubscriptions(task1.Result, displayMode); });
                task.Start();
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Handles calendar sync request.
        /// </summary>
        private void Application_FolderSyncCompleted(object sender, EventArgs args)
        {
            // Folder syncs are reported even when the service is not listening, for example during
            // shutdown, or before the startup delay has elapsed. Those reports are ignored here.
            if (!IsListeningForFolderSync || IsDelayedSyncTimerRunning)
            {
                return;
            }

            // The display mode follows the registry setting: the icon with balloon when it is
            // enabled, otherwise the progress bar.
            DoLaunchSyncSubscriptions(IsNotificationIconEnabled ? SyncServiceDisplayMode.NotificationIconWithBalloon : SyncServiceDisplayMode.ProgressBar);
        }

        /// <summary>
        /// Handler for Delayed Sync Timer tick event
        /// </summary>
        private void DelayedSyncTimer_Tick(object sender, EventArgs args)
        {
            // Marking the time tells StartFolderSyncListener that the startup delay has already
            // passed.
            _lastFolderSyncTime = DateTime.UtcNow;

            DoLaunchSyncSubscriptions(IsNotificationIconEnabled ? SyncServiceDisplayMode.NotificationIconWithBalloon : SyncServiceDisplayMode.ProgressBar);
        }

        /// <summary>
        /// Switches a running headless sync to the visible progress bar. It closes the icon, makes
        /// the bar the batch's display mode, stops waiting for idle, opens the bar, and fills in
        /// the current stage and progress.
        /// </summary>
        private void NotificationIcon_ShowProgressRequested(object sender, EventArgs args)
        {
            try
            {
                // Remove access to the notification icon
                ShutdownNotificationIcon();
                // The end of the batch then shuts the bar down and shows a failure as the bar's
                // mode does, instead of through the icon just shut down.
                _displayMode = SyncServiceDisplayMode.ProgressBar;

                if (_currentUpdateProcess == null) return;

                CalendarUpdateProcessInfo processInfo = _currentUpdateProcess.ProcessInfo;
                if (processInfo == null) return;

                // Without the monitor, a process waiting for idle would not go on, so a process
                // parked in AwaitingIdleForProcessActionList is resumed.
                if (_idleMonitor != null)
                {
                    _idleMonitor.Dispose();
                    _idleMonitor = null;

                    if (processInfo.Stage == CalendarUpdateProcessStage.AwaitingIdleForProcessActionList)
                    {
                        _currentUpdateProcess.Resume();
                    }
                }

                LaunchProgressBar();

                // The bar is filled in at once from the running process's current stage.
                string progressBarMessage = GetProcessStageLabel(processInfo.Stage);
                if (!String.IsNullOrEmpty(progressBarMessage))
                {
                    UpdateProgressBar(progressBarMessage);
                }

                Tuple<int, int> numberTuple = processInfo.StageProgress;

                if (numberTuple != null)
                {
                    // Stage progress 3 of 12 gives 100 × 3 / 12 = 25.0 percent.
                    double notificationProgress = 100 * Convert.ToDouble(numberTuple.Item1) / Convert.ToDouble(numberTuple.Item2);
                    UpdateProgressBar(notificationProgress);
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void NotificationIcon_SettingsRequested(object sender, EventArgs args)
        {
            LaunchSidebarOnEventCalendarPage();
        }

        /// <summary>
        /// Cancels the batch's shared token; the process is expected to end Cancelled, which then
        /// ends the batch. Exceptions are logged.
        /// </summary>
        private void NotificationIcon_CancelRequested(object sender, EventArgs args)
        {
            try
            {
                if (_cancellationTokenSource != null)
                {
                    _cancellationTokenSource.Cancel();
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Only updates the bar; while the notification icon is the display, the meter is null and
        /// progress is ignored.
        /// </summary>
        private void UpdateProcess_ProgressUpdated(object sender, EventArgs args)
        {
            if (_progressMeter == null) return;

            Tuple<int, int> numberTuple = _currentUpdateProcess.ProcessInfo.StageProgress;
            if (numberTuple == null) return;

            // Stage progress 7 of 20 gives 100 × 7 / 20 = 35.0 percent.
            double progress = 100 * Convert.ToDouble(numberTuple.Item1) / Convert.ToDouble(numberTuple.Item2);
            UpdateProgressBar(progress);
        }

        /// <summary>
        /// Updates the bar's status text when a bar is open. On a final stage it raises the
        /// completion event, records a history entry and moves the batch on. It reads the process
        /// through _currentUpdateProcess.
        /// </summary>
        private void UpdateProcessStageUpdated(object sender, EventArgs args)
        {
            CalendarUpdateProcessInfo processInfo = _currentUpdateProcess.ProcessInfo;
            CalendarUpdateProcessStage stage = processInfo.Stage;

            // If the progress meter is appropriately initialised, we'll be able to update its status
            if (_progressMeter != null)
            {
                string progressBarMessage = GetProcessStageLabel(stage);
                if (!String.IsNullOrEmpty(progressBarMessage))
                {
                    UpdateProgressBar(progressBarMessage);
                }
            }

            switch (stage)
            {

                case CalendarUpdateProcessStage.Errored:
                case CalendarUpdateProcessStage.Cancelled:
                case CalendarUpdateProcessStage.Completed:
                    // A run counts as successful only when it Completed and every action of the
                    // process succeeded.
                    bool isSuccessful = (stage == CalendarUpdateProcessStage.Completed) && _currentUpdateProcess.AllActionsSuccessful;
                    var successRecord = Tuple.Create(isSuccessful, _currentUpdateProcess.ExpectedDataSuccessNb, _currentUpdateProcess.ExpectedDataMax);
                    string completionComment = _currentUpdateProcess.CompletionComment;

                    if (SubscriptionUpdateCompleted != null)
                    {
                        Task task = new Task(() =>
                        {
                            SubscriptionUpdateCompleteArgs completedArgs = new SubscriptionUpdateCompleteArgs(processInfo.StartTime, processInfo.SubscriptionId, successRecord);
                            OnSubscriptionUpdateCompleted(this, completedArgs);
                        });
                        task.Start(UiTaskScheduler);
                    }

                    // The values are copied into locals before the history task is queued, because
                    // LaunchPendingProcesses below replaces and disposes the current process.
                    int subscriptionId = processInfo.SubscriptionId;
                    CalendarUpdateProcessOperation operation = processInfo.Operation;
                    DateTime updateTime = processInfo.LastUpdateTime;

                    // The stage word and any non-blank completion comment give, for example, "OK"
                    // alone or "Cancelled: " followed by the comment.
                    var stringBuilder = new System.Text.StringBuilder();
                    switch (stage)
                    {
                        case CalendarUpdateProcessStage.Errored:
                            stringBuilder.Append("Error");
                            break;

                        case CalendarUpdateProcessStage.Cancelled:
                            stringBuilder.Append("Cancelled");
                            break;

                        case CalendarUpdateProcessStage.Completed:
                            stringBuilder.Append("OK");
                            break;
                    }

                    if (!string.IsNullOrWhiteSpace(completionComment))
                    {
                        if (stringBuilder.Length > 0) stringBuilder.Append(": ");
                        stringBuilder.Append(completionComment);
                    }

                    string comment = stringBuilder.ToString();

                    // The history write runs on the non-UI scheduler under the manager lock, the
                    // same lock CheckForSubscriptions uses while loading.
                    var task1 = new Task(delegate
                                             {
                                                 lock (_subscriptionManager)
                                                 {
                                                     var newHistoryEntry = new SubscriptionHistoryEntry
                                                     {
                                                         TimeStamp = updateTime,
                                                         Operation = operation,
                                                         Comment = comment,
                                                         Stage = stage
                                                     };
                                                     _subscriptionManager.RegisterEventInHistory(subscriptionId, newHistoryEntry);
                                                 }
                                             });
                    task1.Start(NonUiTaskScheduler);

                    // A cancel ends the whole batch and leaves the rest of it unstarted, whereas
                    // an error or a completion moves on to the next process.
                    if (stage == CalendarUpdateProcessStage.Cancelled)
                    {
                        EndPendingProcesses();
                    }
                    else
                    {
                        LaunchPendingProcesses();
                    }

                    break;
            }
        }

        /// <summary>
        /// Runs when the last reference is released: it stops a pending startup delay, turns folder
        /// sync notifications off and clears the singleton, so the next GetInstance builds a new
        /// service.
        /// </summary>
        private void OnDispose()
        {
            // remove the delayed sync timer if it hasn't completed yet
            if (IsDelayedSyncTimerRunning)
            {
                ShutdownDelayedSyncTimer();
            }

            // If folder sync notifications are ongoing, pause them.
            if (Application != null && Application.IsNotifyEnabled(ChronosOutlookApplicationEvent.FolderSyncCompletion))
            {
                Application.SetNotify(ChronosOutlookApplicationEvent.FolderSyncCompletion, false);
            }

            _syncService = null;
        }
        #endregion Event Handlers
        #region Deprecated sync service
        /// <summary>
        /// Add Balloon tip with error message when old subscription files are found
        /// </summary>
        private void LaunchDepOldSubscriptionErrorNotificationIcon()
        {
            // Shows the subscription icon and then its error balloon, both under the lock.
            lock (_thisLock)
            {
                _subNotificationIcon.Show();
                _subNotificationIcon.ShowBalloonError(Resources.OldSubscriptionErrorMessageBalloon);
            }
        }

        /// <summary>
        /// Unsubscribe the notify option that was not remove in the Deprecated sync servvice.
        /// </summary>
        private void LaunchDepSyncRemovalNotifications()
        {
            // Turns folder sync completion notifications off only when they are on.
            if (Application.IsNotifyEnabled(ChronosOutlookApplicationEvent.FolderSyncCompletion))
            {
                Application.SetNotify(ChronosOutlookApplicationEvent.FolderSyncCompletion, false);
            }
        }
        #endregion Deprecated sync service

        #region IDisposable

        /// <summary>
        /// Releases one reference taken by GetInstance. Calls made when the count is already zero
        /// are ignored, and cleanup runs only when the count reaches zero.
        /// </summary>
        public void Dispose()
        {
            if (_refCount <= 0)
            {
                return;
            }

            _refCount -= 1;
            if (_refCount == 0)
            {
                OnDispose();
            }
        }

        #endregion IDisposable
    }
}
