/*
 * Runs one calendar subscription update as a chain of stages: fetch and parse the feed, read the
 * appointments in the target Outlook folder that carry this subscription's UID property, compare
 * the two sets to build delete, create and update actions, and then apply those actions. NextStage
 * chooses each stage and runs its work on the non-UI scheduler, and a continuation on the UI
 * scheduler calls NextStage again. Worker methods do not throw; on failure they queue Errored in
 * _queuedStage and set a completion comment, and NextStage picks these up. Applying actions can
 * pause when the idle monitor reports activity, and it continues from the same action index when
 * Resume is called. Callers construct the process, may set AppIdleMonitor, call Start, watch
 * StageChanged and ProgressUpdated, and then Dispose.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.NetworkInformation;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;

using Resources = BelreVo.Chronos.Services.Properties.Resources;

namespace BelreVo.Chronos.Services.Sync
{
    internal class CalendarUpdateProcess : IDisposable
    {
        private readonly IProcessContextProvider _contextProvider;
        private readonly Subscription _subscription;
        /// <summary>
        /// Name of the appointment property that holds the feed UID for this subscription. It is
        /// written onto parsed appointments and is also used to query the existing folder, so the
        /// two sets are matched by it.
        /// </summary>
        private readonly string _uidPropName;
        /// <summary>
        /// Built lazily by CalendarName and set again by FetchExistingCalendarData from the
        /// subscription's calendar store and entry IDs.
        /// </summary>
        private OutlookObjKey _subjectFolderKey;

        private readonly CalendarUpdateProcessInfo _processInfo;

        /// <summary>
        /// Stage that a worker or the idle handler asks NextStage to switch to next. Invalid means
        /// nothing is queued, and NextStage resets it to Invalid once it has used it.
        /// </summary>
        private CalendarUpdateProcessStage _queuedStage;

        private CancellationToken _cancellationToken;

        /// <summary>
        /// Guards the stage checks in ProcessActions against the writes from Resume and
        /// IdleMonitor_StatusChanged, which can run on other threads.
        /// </summary>
        private readonly object _queuedStageLock;


        private string _completionComment;

        private IdleMonitor _idleMonitor;

        private IList<ICalendarData> _calendarDataList;
        /// <summary>
        /// Maps each feed UID already present in the folder to the key of its appointment. It stays
        /// null until FetchExistingCalendarData finishes without error.
        /// </summary>
        private IDictionary<string,OutlookObjKey> _existingAppointments;
        /// <summary>
        /// Settings reported to the usage log. It starts with the subscription type, and the fetch
        /// stages add the reminder, busy status and calendar kind.
        /// </summary>
        private readonly Dictionary<string, string> _usageProps;

        #region Actions

        /// <summary>
        /// Pairs a success count with an expected count, and is used for each action kind and for
        /// the totals.
        /// </summary>
        internal struct ActionCount
        {
            public int SuccessNb { get; set; }
            public int Max { get; set; }

            /// <summary>
            /// Adds both fields separately: {2,3} + {1,4} gives {3,7}. ProcessActions sums creates
            /// and updates this way.
            /// </summary>
            public static ActionCount operator +(ActionCount ac1, ActionCount ac2)
            {
                return new ActionCount { SuccessNb = ac1.SuccessNb + ac2.SuccessNb, Max = ac1.Max + ac2.Max };
            }

            /// <summary>
            /// Formats as success/max, for example "3/5", for the debug log.
            /// </summary>
            public override string ToString()
            {
                return SuccessNb.ToString() + "/" + Max.ToString();
            }
        }

        private IList<CalendarItemAction> _actions;
        private ActionCount _createCount;
        private ActionCount _updateCount;
        private ActionCount _deleteCount;

        private ActionCount _expectedDataCount;
        private ActionCount _totalCount;
        /// <summary>
        /// Index of the next action to apply. It is kept across idle pauses, so a resumed
        /// ProcessActions continues where it stopped instead of starting over.
        /// </summary>
        private int _actionNo;

        #endregion

        #region Events

        internal event EventHandler<EventArgs> ProgressUpdated;
        internal event EventHandler<EventArgs> StageChanged;

        #endregion

        #region Constants
        /// <summary>
        /// ProgressUpdated is raised only when _actionNo is a multiple of this value. With 200
        /// actions, it reports 64/200, 128/200 and 192/200.
        /// </summary>
        private const int UpdateProgressFrequency = 64;
        /// <summary>
        /// Feature that must be active before appointments can be written into a shared calendar.
        /// </summary>
        private const string SharedCalendarSubscriptionFeature = "OutlookEventSharedCalendar";
        /// <summary>
        /// Used both as a registry value name under the sidebar settings path and as a usage
        /// property key.
        /// </summary>
        private const string ReminderInMinutesKey = "ReminderInMinutes";
        private const string BusyStatusKey = "BusyStatus";
        private const string SubscriptionTypeKey = "subscriptionType";

        #endregion

        /// <summary>
        /// True once Start has moved the stage past AwaitingInit, including after the process has
        /// finished.
        /// </summary>
        internal bool HasBeenStarted => _processInfo.Stage != CalendarUpdateProcessStage.AwaitingInit;

        /// <summary>
        /// The stage AwaitingIdleForProcessActionList counts as running, because the process is
        /// only paused there.
        /// </summary>
        internal bool IsRunning =>
            _processInfo.Stage != CalendarUpdateProcessStage.AwaitingInit &&
            _processInfo.Stage != CalendarUpdateProcessStage.Invalid &&
            _processInfo.Stage != CalendarUpdateProcessStage.Cancelled &&
            _processInfo.Stage != CalendarUpdateProcessStage.Errored &&
            _processInfo.Stage != CalendarUpdateProcessStage.Completed;

        /// <summary>
        /// Builds a new info object from the current one each time it is read, so callers do not
        /// get the internal field.
        /// </summary>
        internal CalendarUpdateProcessInfo ProcessInfo => new CalendarUpdateProcessInfo(_processInfo);

        public string CompletionComment => _completionComment;

        public int ExpectedDataSuccessNb => _expectedDataCount.SuccessNb;
        public int ExpectedDataMax => _expectedDataCount.Max;

        public bool AllActionsSuccessful => _totalCount.SuccessNb == _totalCount.Max;

        /// <summary>
        /// Resolves the folder's display name on each call. It returns null if the key no longer
        /// fetches a folder.
        /// </summary>
        public string CalendarName
        {
            get
            {
                if (_subjectFolderKey == null)
                    _subjectFolderKey = new OutlookObjKey(_subscription.Calendar.StoreID, _subscription.Calendar.EntryID);
                // The fetched object is disposed by the using block after the name is read.
                using (OutlookObj o = _contextProvider.Application.FetchObject(_subjectFolderKey))
                    if (o is OutlookFolder folder)
                        return folder.NameAsNavigationPane;
                return null;
            }
        }

        public string SubscriptionType => _subscription.Type;

        /// <summary>
        /// The old monitor is detached before the new one is attached, so a replaced monitor no
        /// longer triggers Resume. Setting null detaches only.
        /// </summary>
        internal IdleMonitor AppIdleMonitor
        {
            set
            {
                if (_idleMonitor != null)
                    _idleMonitor.StatusChanged -= IdleMonitor_StatusChanged;
                _idleMonitor = value;
                if (_idleMonitor != null)
                    _idleMonitor.StatusChanged += IdleMonitor_StatusChanged;
            }
        }

        internal CalendarUpdateProcess(IProcessContextProvider contextProvider, Subscription subscription,
                                            CalendarUpdateProcessOperation operation,
                                            SyncServiceDisplayMode displayMode)
        {
            _queuedStageLock = new object();
            _contextProvider = contextProvider;

            _subscription = subscription;
            // The property name depends on the subscription Id, so each subscription tracks only
            // its own appointments in a shared folder.
            _uidPropName = ChronosOutlookApplication.NumberedUidPropName(_subscription.Id);

            _processInfo = new CalendarUpdateProcessInfo(subscription.Id)
            {
                Operation = operation,
                Stage = CalendarUpdateProcessStage.AwaitingInit,
                DisplayMode = displayMode,
            };
            _calendarDataList = new List<ICalendarData>();
            _updateStopwatch = new Stopwatch();
            // SubscriptionType reads _subscription, which is why this line comes after
            // _subscription is assigned.
            _usageProps = new Dictionary<string, string>{{SubscriptionTypeKey, SubscriptionType}};
            _createCount = new ActionCount();
            _updateCount = new ActionCount();
            _deleteCount = new ActionCount();
            _expectedDataCount = new ActionCount();
            _totalCount = new ActionCount();
        }

        private void OnStageChange(object sender, EventArgs args)
        {
            // The elapsed time is measured from Start, so each stage log shows the total time so
            // far, not the time spent in that stage.
            OfficeLogger.Info($"Time Elapsed: {_updateStopwatch.ElapsedMilliseconds} ms - Stage: {_processInfo.Stage}");
            StageChanged?.Invoke(sender, args);
        }

        private void OnProgressUpdate(object sender, EventArgs args)
        {
            ProgressUpdated?.Invoke(sender, args);
        }

        internal class MissingConnectionException : Exception
        {
            public MissingConnectionException(string message) : base(message) { }
        }

        /// <summary>
        /// Starts from the resource error text and adds a hint about which link is down. If the
        /// network and the service both look reachable, only the base text is kept.
        /// </summary>
        private MissingConnectionException NewMissingConnectionException()
        {
            StringBuilder sb = new StringBuilder(Resources.ErrorFetchFeed);
            if (!NetworkInterface.GetIsNetworkAvailable())
                sb.Append(" Please check your internet connection.");
            else if (!FdsApi.IsOnline())
                sb.Append(" Please check your connection to BelreVo.");
            return new MissingConnectionException(sb.ToString());
        }

        private bool IsConnectedToBelreVo => NetworkInterface.GetIsNetworkAvailable() && FdsApi.IsOnline();

        private void FetchAndParseFeed()
        {
            try
            {
                // In ProgressBar display mode this early check is skipped. A null reader below
                // still ends in the same missing-connection error.
                if (_processInfo.DisplayMode != SyncServiceDisplayMode.ProgressBar && !IsConnectedToBelreVo)
                    throw NewMissingConnectionException();

                using (StreamReader sr = CalendarDataSource.OpenViaFuelService(_subscription.Link))
                {
                    if (sr == null)
                        throw NewMissingConnectionException();
                    // Stays null when the registry value is missing or is not an integer. The
                    // appointment then gets no explicit reminder, while the usage log records
                    // "15".
                    int? reminderInMinutes = null;
                    if (RegistryHelper.RegistrySettingExists(Resources.OutlookSidebarSettingRegistryPath,
                            ReminderInMinutesKey) &&
                        int.TryParse(
                            RegistryHelper.GetRegistryStringSetting(Resources.OutlookSidebarSettingRegistryPath,
                                ReminderInMinutesKey), out int reminderValue))
                    {
                        reminderInMinutes = reminderValue;
                    }

                    _usageProps.Add(ReminderInMinutesKey, reminderInMinutes.HasValue ? reminderInMinutes.ToString() : "15");
                    OutlookAppointmentBusyStatus? busyStatus = null;
                    // Enum.TryParse also accepts numeric strings that match no member, for example
                    // "42". IsDefined rejects those values, so only named busy statuses are used.
                    if (RegistryHelper.RegistrySettingExists(Resources.OutlookSidebarSettingRegistryPath,
                            BusyStatusKey) &&
                        Enum.TryParse(
                            RegistryHelper.GetRegistryStringSetting(Resources.OutlookSidebarSettingRegistryPath,
                                BusyStatusKey), out OutlookAppointmentBusyStatus enumBusyStatus) && Enum.IsDefined(typeof(OutlookAppointmentBusyStatus),enumBusyStatus))
                    {
                        busyStatus = enumBusyStatus;
                    }

                    // When no valid setting exists, the usage log records olOutOfOffice, and the
                    // appointments get a null BusyStatus.
                    _usageProps.Add(BusyStatusKey, busyStatus.HasValue ? busyStatus.ToString() : OutlookAppointmentBusyStatus.olOutOfOffice.ToString());
                    FeedParser parser = new FeedParser();
                    parser.Read(sr);
                    if (!parser.IsParsingComplete)
                        throw new InvalidDataException("Feed parsing did not complete.");
                    // An empty parse leaves _calendarDataList as it was. In Sync
                    // mode that is the empty list from the constructor, so every existing item
                    // would be deleted. An incomplete parse is treated as an error.
                    if (parser.Results != null && parser.Results.Count > 0)
                    {
                        _calendarDataList = parser.Results;
                        foreach (ICalendarData calendarData in _calendarDataList)
                            foreach (IAppointmentData appointment in calendarData.Appointments)
                            {
                                // Tags each parsed appointment with the subscription owner and
                                // with its UID under the per-subscription property. Items created
                                // later carry this UID, so the next sync can find them again.
                                appointment.Properties.Add("x-belrevo-chronos-owner", _subscription.Owner);
                                appointment.Properties.Add(_uidPropName, appointment.UniqueId);
                                appointment.ReminderInMinutes = reminderInMinutes;
                                appointment.BusyStatus = busyStatus;
                            }
                    }
                }
            }
            catch (MissingConnectionException ex)
            {
                _queuedStage = CalendarUpdateProcessStage.Errored;
                _completionComment = ex.Message;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                _queuedStage = CalendarUpdateProcessStage.Errored;
                _completionComment = "Unable to process feed.";
            }
        }

        private void FetchExistingCalendarData()
        {
            try
            {
                ChronosOutlookApplication app = _contextProvider.Application;
                OutlookCalendarKey calendarKey = _subscription.Calendar;
                // The folder key is set again here from the subscription, so later actions use the
                // calendar as it is now configured.
                _subjectFolderKey = new OutlookObjKey(calendarKey.StoreID, calendarKey.EntryID);
                IFolderQuery folderQuery = new ChronosOutlookFolderQuery(_uidPropName);
                IDictionary<string,OutlookObjKey> existingAppointments;
                using (OutlookObj folderObj = app.FetchObject(_subjectFolderKey))
                {
                    // A missing or deleted folder, an unlicensed shared calendar, or insufficient
                    // permissions each throw ArgumentException. The catch below shows that
                    // exception's message to the user as the completion comment.
                    if (!(folderObj is OutlookFolder subjectFolder) || !subjectFolder.Exists)
                        throw new ArgumentException(Resources.RemovedCalendarErrorMessage);

                    if (subjectFolder.IsSharedCalendar &&
                        !AtlasProductValidity.IsAtlasFeatureActive(SharedCalendarSubscriptionFeature))
                        throw new ArgumentException("Subscription is required for adding events into another person's calendar.");
                    if (!subjectFolder.Permissions.AreEnoughToSync)
                        throw new ArgumentException(
                            "The calendar synchronization is denied.\n" +
                            "The following permissions need to be enabled: " +
                            subjectFolder.Permissions.MissingRightsToSync + ".");
                    existingAppointments = subjectFolder.FetchAppointments(folderQuery);
                    // A null result is treated as failed detection of the user property in this
                    // folder. The error message names the folder when it has a name.
                    if (existingAppointments == null)
                    {
                        StringBuilder sb =
                            new StringBuilder(Resources.AppointmentUserPropertyDetectionErrorMessage);
                        string folderName = subjectFolder.NameAsNavigationPane;
                        if (!string.IsNullOrEmpty(folderName))
                        {
                            sb.Append(" in \"");
                            sb.Append(folderName);
                            sb.Append("\"");
                        }

                        sb.Append(".");
                        throw new ArgumentException(sb.ToString());
                    }
                    _usageProps.Add("Calendar", subjectFolder.IsSharedCalendar ? "Shared" : "Personal");
                }

                // Sends the settings at most once per calendar day. The date check compares
                // LastUsageDateTime with today and then stamps the current time.
                if (_usageProps.Count > 0 && _subscription.LastUsageDateTime.Date != DateTime.Today)
                {
                    OfficeLogger.Usage("Sync Settings",_usageProps);
                    _subscription.LastUsageDateTime = DateTime.Now;
                }

                // Assigned only after every check has passed, so on failure _existingAppointments
                // stays null and the queued Errored stage stops the process before actions are
                // built.
                _existingAppointments = existingAppointments;
            }
            catch (ArgumentException ex)
            {
                OfficeLogger.Error(ex);
                _queuedStage = CalendarUpdateProcessStage.Errored;
                _completionComment = ex.Message;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                _queuedStage = CalendarUpdateProcessStage.Errored;
                _completionComment = "Unable to fetch existing calendar appointments.";
            }
        }

        /// <summary>
        /// Sorts the feed against the folder by UID. Feed UIDs already in the folder become
        /// updates, new UIDs become creates, and folder UIDs missing from the feed become deletes.
        /// For a feed {A,B} and a folder {B,C}, it creates A, updates B and deletes C, giving a
        /// total of 3. In Reset mode the feed list is still empty, so every tracked item is
        /// deleted.
        /// </summary>
        private void BuildActionsSync()
        {
            try
            {
                IDictionary<string,IAppointmentData> srcAppointmentsToCreateRaw = new Dictionary<string, IAppointmentData>();
                IDictionary<string,IAppointmentData> srcAppointmentsToUpdate = new Dictionary<string, IAppointmentData>();
                IList<OutlookObjKey> destAppointmentsToDelete = new List<OutlookObjKey>();
                if (_existingAppointments == null)
                {
                    foreach (ICalendarData calendarData in _calendarDataList)
                        foreach (IAppointmentData appointment in calendarData.Appointments)
                        {
                            // Dictionary.Add throws on a duplicate UID in the feed. The catch then
                            // ends the process as Errored.
                            srcAppointmentsToCreateRaw.Add(appointment.UniqueId, appointment);
                        }
                }
                else
                {
                    foreach (ICalendarData calendarData in _calendarDataList)
                        foreach (IAppointmentData appointment in calendarData.Appointments)
                        {
                            if (!_existingAppointments.ContainsKey(appointment.UniqueId))
                            {
                                srcAppointmentsToCreateRaw.Add(appointment.UniqueId, appointment);
                            }
                            else
                            {
                                srcAppointmentsToUpdate.Add(appointment.UniqueId, appointment);
                            }
                        }

                    foreach (string uid in _existingAppointments.Keys)
                    {
                        if (!srcAppointmentsToCreateRaw.ContainsKey(uid) && !srcAppointmentsToUpdate.ContainsKey(uid))
                            destAppointmentsToDelete.Add(_existingAppointments[uid]);
                    }
                }

                _createCount.Max = srcAppointmentsToCreateRaw.Count;
                _updateCount.Max = srcAppointmentsToUpdate.Count;
                _deleteCount.Max = destAppointmentsToDelete.Count;
                // This total bounds the ProcessActions loop and is the Max used by
                // AllActionsSuccessful.
                _totalCount.Max = _createCount.Max + _updateCount.Max + _deleteCount.Max;

                #region Actions

                // Actions are stored in a fixed order: deletes, then creates, then updates.
                // ProcessActions walks this order by _actionNo.
                _actions = new List<CalendarItemAction>(_totalCount.Max);

                foreach (OutlookObjKey key in destAppointmentsToDelete)
                {
                    _actions.Add(new DeleteCalendarItemAction(key));
                }

                foreach (IAppointmentData srcAppointmentData in srcAppointmentsToCreateRaw.Values)
                {
                    _actions.Add(new CreateCalendarItemAction(_subjectFolderKey, srcAppointmentData));
                }

                if (_existingAppointments != null)
                    foreach (IAppointmentData srcAppointmentData in srcAppointmentsToUpdate.Values)
                    {
                        _actions.Add(new UpdateCalendarItemAction(_existingAppointments[srcAppointmentData.UniqueId], srcAppointmentData));
                    }

                destAppointmentsToDelete.Clear();
                srcAppointmentsToCreateRaw.Clear();
                srcAppointmentsToUpdate.Clear();

                #endregion
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                _queuedStage = CalendarUpdateProcessStage.Errored;
                _completionComment = "Unable to complete building action list.";
            }
        }

        /// <summary>
        /// Applies actions from _actionNo onward and counts each success by kind. After each action
        /// it checks whether to stop for cancellation or a queued stage change. The finally block
        /// always updates the totals, logs timing and sets the completion comment, including when
        /// the run stops for an idle pause.
        /// </summary>
        private void ProcessActions()
        {
            ChronosOutlookApplication app;
            OutlookFolder subjectFolder = null;

            int updatedItemsForUsageReport = 0;

            #region Actions
            try
            {
                app = _contextProvider.Application;
                while (_actionNo < _totalCount.Max)
                {
                    CalendarItemAction action = _actions[_actionNo];
                    switch (action.ActionType)
                    {
                        case CalendarItemActionType.CreateItem:
                            CreateCalendarItemAction createAction = (CreateCalendarItemAction) action;
                            // The create destination folder is kept between create actions and
                            // fetched again only when the destination key changes. Every create
                            // here uses _subjectFolderKey, so the folder is fetched once per run.
                            if (subjectFolder != null &&
                                subjectFolder.Key.CompareTo(createAction.DestFolderKey) != 0)
                            {
                                subjectFolder.Dispose();
                                subjectFolder = null;
                            }

                            if (subjectFolder == null)
                            {
                                OutlookFolder folder = app.FetchObject(createAction.DestFolderKey) as OutlookFolder;
                                if (folder == null)
                                    throw new ArgumentException("Folder key not valid");
                                subjectFolder = folder;
                            }

                            // A create counts as successful only when an appointment object is
                            // returned.
                            if (subjectFolder.CreateAppointment(createAction.SrcAppointmentData) != null)
                                _createCount.SuccessNb++;
                            break;
                        case CalendarItemActionType.UpdateItem:
                            UpdateCalendarItemAction updateAction = (UpdateCalendarItemAction) action;
                            bool updated = false;
                            using (OutlookObj subjectItemObj = app.FetchObject(updateAction.SubjectItemKey))
                                if (subjectItemObj is OutlookAppointment subjectAppointment)
                                {
                                    subjectAppointment.DisableGarbageCollectOnDispose = true;
                                    // The item is saved only when PopulateFields returns true. An
                                    // update still counts as successful when nothing needed
                                    // saving. The updated flag feeds the annotated-events usage
                                    // report.
                                    if (subjectAppointment.PopulateFields(updateAction.AppointmentData, out updated))
                                        subjectAppointment.Save();
                                    _updateCount.SuccessNb++;
                                    if (updated)
                                        updatedItemsForUsageReport++;
                                }
                            break;
                        case CalendarItemActionType.DeleteItem:
                            DeleteCalendarItemAction deleteAction = (DeleteCalendarItemAction) action;
                            // If the key no longer fetches an appointment, the delete is not
                            // counted as a success, so AllActionsSuccessful becomes false.
                            using (OutlookObj subjectItemObj = app.FetchObject(deleteAction.SubjectItemKey))
                                if (subjectItemObj is OutlookAppointment subjectAppointment)
                                {
                                    subjectAppointment.DisableGarbageCollectOnDispose = true;
                                    subjectAppointment.Delete();
                                    _deleteCount.SuccessNb++;
                                }
                            break;
                        default:
                            OfficeLogger.Error("Unsupported action: " + action.ActionType);
                            break;
                    }

                    _actionNo++;

                    // Because this is a CPU intensive process with high I/O and we do not want to hoik the 
                    // whole machine, we pause work in alarm changes.
                    lock (_queuedStageLock)
                    {
                        if (_cancellationToken.IsCancellationRequested)
                            break;
                        // A queued stage that differs from the current one, such as Errored or
                        // AwaitingIdleForProcessActionList, ends this run after the current
                        // action. NextStage then moves to that stage.
                        if (_queuedStage != CalendarUpdateProcessStage.Invalid && _queuedStage != _processInfo.Stage)
                            break;
                    }

                    if (_actionNo % UpdateProgressFrequency == 0)
                    {
                        _processInfo.StageProgress = new Tuple<int, int>(_actionNo, _totalCount.Max);
                        OnProgressUpdate(this, EventArgs.Empty);
                    }

                    // Gives other threads a chance to run between actions.
                    Thread.Yield();
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                _queuedStage = CalendarUpdateProcessStage.Errored;
                _completionComment = "Unable to complete update.";
            }
            finally
            {
                // The counts build up across resumed runs, so these totals cover all actions
                // applied so far and not only this run.
                _expectedDataCount = _createCount + _updateCount;
                _totalCount.SuccessNb = _expectedDataCount.SuccessNb + _deleteCount.SuccessNb;
                OfficeLogger.Debug("Processed " + _totalCount + " actions: " + _createCount + " creations, " + _updateCount + " updates and " + _deleteCount + " deletions.");
                float updateTime = _updateStopwatch.ElapsedMilliseconds/1000.0f ;
                // Reported only when at least one update changed an existing item and at least one
                // create or update succeeded.
                if (updatedItemsForUsageReport > 0 && _expectedDataCount.SuccessNb > 0)
                {
                    Dictionary<string,string> chronosUsageProps = new Dictionary<string, string>
                    {
                        {"noteCount", updatedItemsForUsageReport.ToString()},
                        {"eventCount", _expectedDataCount.SuccessNb.ToString()}
                    };
                    OfficeLogger.Usage("AnnotatedCalendarEvents", chronosUsageProps);
                }

                Dictionary<string, string> usageProps = new Dictionary<string, string>
                {
                    {"EventCount", "@JSON:"+_expectedDataCount.SuccessNb}
                };
                OfficeLogger.LogTiming("ChronosServices::Synchronization", updateTime, _contextProvider.AppInfo.Name,
                    _contextProvider.AppInfo.Version, props: usageProps);

                // Releases the cached create folder, including when an exception left it open.
                subjectFolder?.Dispose();

                // An error comment is kept. Otherwise, for example with 3 of 5 successful, the
                // comment becomes "Unable to synchronize them all (3 success out of 5)", and it is
                // cleared when every action succeeded.
                if (_queuedStage != CalendarUpdateProcessStage.Errored)
                {
                    if (!AllActionsSuccessful)
                        _completionComment = "Unable to synchronize them all (" + _totalCount.SuccessNb +
                                             " success out of " + _totalCount.Max + ")";
                    else
                        _completionComment = null;
                }
            }

            #endregion
        }

        internal void Start()
        {
            // Only the first call starts the chain. Later calls return without doing anything.
            if (_processInfo.Stage != CalendarUpdateProcessStage.AwaitingInit)
                return;

            // The token must be read before NextStage, because both the stage choice and the task
            // creation depend on it.
            _cancellationToken = _contextProvider.ProcessCancellationTokenSource.Token;

            _processInfo.StartTime = DateTime.UtcNow;
            _updateStopwatch.Start();
            NextStage();
        }

        /// <summary>
        /// Does something only while the process is paused waiting for idle. It queues
        /// ProcessActionList, and NextStage starts a new ProcessActions run that continues from
        /// _actionNo.
        /// </summary>
        public void Resume()
        {
            if (_processInfo.Stage == CalendarUpdateProcessStage.AwaitingIdleForProcessActionList)
            {
                lock (_queuedStageLock)
                {
                    _queuedStage = CalendarUpdateProcessStage.ProcessActionList;
                }

                NextStage();
            }
        }

        private readonly Stopwatch _updateStopwatch;

        /// <summary>
        /// Chooses the next stage in priority order: cancellation first, then a queued stage, then
        /// the normal successor of the current stage. It then starts that stage's work. Fetch,
        /// build and process stages run on the non-UI scheduler, with a continuation on the UI
        /// scheduler that calls this method again. Any other stage starts no task, so the chain
        /// stops there.
        /// </summary>
        private void NextStage()
        {
            CalendarUpdateProcessStage stage = CalendarUpdateProcessStage.Invalid;
            if (_cancellationToken.IsCancellationRequested)
                stage = CalendarUpdateProcessStage.Cancelled;
            else if (_queuedStage != CalendarUpdateProcessStage.Invalid)
            {
                stage = _queuedStage;
                _queuedStage = CalendarUpdateProcessStage.Invalid;
            }
            else
            {
                // Sync begins with FetchingData, and Reset skips straight to FetchingExisting. Any
                // other combination of operation and current stage leaves stage as Invalid.
                switch (_processInfo.Stage)
                {
                    case CalendarUpdateProcessStage.AwaitingInit:
                        if (_processInfo.Operation == CalendarUpdateProcessOperation.Sync)
                            stage = CalendarUpdateProcessStage.FetchingData;
                        else if (_processInfo.Operation == CalendarUpdateProcessOperation.Reset)
                            stage = CalendarUpdateProcessStage.FetchingExisting;
                        break;
                    case CalendarUpdateProcessStage.FetchingData:
                        stage = CalendarUpdateProcessStage.FetchingExisting;
                        break;
                    case CalendarUpdateProcessStage.FetchingExisting:
                        stage = CalendarUpdateProcessStage.BuildActionList;
                        break;
                    case CalendarUpdateProcessStage.BuildActionList:
                        // Without a monitor, or while the application is idle, the actions run at
                        // once. Otherwise the process waits for IdleMonitor_StatusChanged to call
                        // Resume.
                        if (_idleMonitor != null && !_idleMonitor.IsIdle)
                            stage = CalendarUpdateProcessStage.AwaitingIdleForProcessActionList;
                        else
                            stage = CalendarUpdateProcessStage.ProcessActionList;
                        break;
                    case CalendarUpdateProcessStage.ProcessActionList:
                        stage = CalendarUpdateProcessStage.Completed;
                        break;
                }

                if (_processInfo.Stage == CalendarUpdateProcessStage.Invalid)
                    return;
            }

            // Progress is cleared on every transition, because it describes only the current
            // stage.
            _processInfo.StageProgress = null;

            _processInfo.Stage = stage;
            _processInfo.LastUpdateTime = DateTime.UtcNow;
            switch (stage)
            {
                case CalendarUpdateProcessStage.FetchingData:
                    // The fetch tasks take the token, so a cancelled token stops them from
                    // starting. The continuation still runs, and NextStage then chooses Cancelled.
                    Task fetchDataTask = new Task(FetchAndParseFeed, _cancellationToken);

                    fetchDataTask.ContinueWith(task => NextStage(), _contextProvider.UiTaskScheduler);
                    fetchDataTask.Start(_contextProvider.NonUiTaskScheduler);
                    break;
                case CalendarUpdateProcessStage.FetchingExisting:
                    Task fetchExistingTask = new Task(FetchExistingCalendarData, _cancellationToken);

                    fetchExistingTask.ContinueWith(task => NextStage(), _contextProvider.UiTaskScheduler);
                    fetchExistingTask.Start(_contextProvider.NonUiTaskScheduler);
                    break;
                case CalendarUpdateProcessStage.BuildActionList:
                    // The build and process tasks take no token. ProcessActions checks
                    // cancellation itself after each action.
                    Task buildListTask = new Task(BuildActionsSync);

                    buildListTask.ContinueWith(task => NextStage(), _contextProvider.UiTaskScheduler);
                    buildListTask.Start(_contextProvider.NonUiTaskScheduler);
                    break;
                case CalendarUpdateProcessStage.ProcessActionList:
                    Task processTask = new Task(ProcessActions);

                    processTask.ContinueWith(task => NextStage(), _contextProvider.UiTaskScheduler);
                    processTask.Start(_contextProvider.NonUiTaskScheduler);
                    break;
                case CalendarUpdateProcessStage.Cancelled:
                    // An earlier error or partial-result comment is kept, and the cancellation
                    // text is used only when no comment exists.
                    if (String.IsNullOrEmpty(_completionComment))
                        _completionComment = "Calendar synchronization cancelled.";
                    break;
            }

            OnStageChange(this, EventArgs.Empty);
        }

        /// <summary>
        /// Becoming idle calls Resume, which does nothing unless the process is waiting. Becoming
        /// busy while actions are running queues the waiting stage, so the loop stops after the
        /// current action and keeps its index.
        /// </summary>
        private void IdleMonitor_StatusChanged(object sender, EventArgs args)
        {
            if (_idleMonitor.IsIdle)
                Resume();
            else
            {
                if (_processInfo.Stage == CalendarUpdateProcessStage.ProcessActionList)
                {
                    lock (_queuedStageLock)
                    {
                        _queuedStage = CalendarUpdateProcessStage.AwaitingIdleForProcessActionList;
                    }
                }
            }
        }

        private bool _isDisposed;
        /// <summary>
        /// Can be called more than once, and only the first call has an effect. It detaches from
        /// the idle monitor so later idle changes cannot restart the work, and it empties the feed,
        /// existing-item and action collections.
        /// </summary>
        public void Dispose()
        {
            if (_isDisposed) return;
            _isDisposed = true;
            _subjectFolderKey = null;
            if (_idleMonitor != null)
            {
                _idleMonitor.StatusChanged -= IdleMonitor_StatusChanged;
                _idleMonitor = null;
            }

            _calendarDataList?.Clear();
            _existingAppointments?.Clear();
            _actions?.Clear();


            if (_contextProvider?.Application != null)
            {
                _contextProvider.Application.CleanupCache();
            }
        }
    }
}
