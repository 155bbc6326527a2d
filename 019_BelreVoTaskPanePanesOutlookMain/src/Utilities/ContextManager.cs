using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows.Threading;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Outlook;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.TaskPane.FuelService;
using System.Runtime.CompilerServices;
using System.Collections.Specialized;
using System.Linq;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    /// <summary>
    /// One shared instance per process, handed out by GetInstance and torn down only when the
    /// reference count that Dispose decrements reaches zero.
    /// </summary>
    public class ContextManager : IFeaturesSource, ISioContextProvider, IDisposable
    {
        /// <summary>
        /// Registry location and value name that ControlNotificationIcon writes once, only if the
        /// value does not exist yet.
        /// </summary>
        private const string SettingRegistryPath = @"Sidebar\Settings\Outlook";
        private const string NotificationIconRegistryName = "NotificationIcon";
        /// <summary>
        /// Query-string key whose value PostProcessSnapshot compares between the stored sidebar
        /// link and the rebuilt action arguments.
        /// </summary>
        private const string ReportKey = "report";

        /// <summary>
        /// Selection key held after construction and after StopExternalEventHandlers, before any
        /// real selection has been evaluated.
        /// </summary>
        private static readonly OutlookObjKey DummySelectionItemKey = OutlookObjKey.DummyPendingObjKey;

        /// <summary>
        /// Created in ConnectToOutlook and disposed in DisconnectFromOutlook; DoChangeSelection
        /// uses its SelectionSource for Inspector windows while connected.
        /// </summary>
        private OutlookMonitor _outlookMonitor;
        private OutlookWindowRef _windowRef;
        /// <summary>
        /// True only for an Inspector window that Outlook reports as in composition mode; it is
        /// passed to the property evaluator for every selection.
        /// </summary>
        private bool _windowWritable;
        /// <summary>
        /// Updated by OnConnectionStatusChanged and exposed to clients as
        /// SioContextAccessor.IsOnline.
        /// </summary>
        private bool _isConnected;

        /// <summary>
        /// Selection state that DoChangeSelection resets and then fills from the fetched item; the
        /// key is null when no Outlook item is selected.
        /// </summary>
        private OutlookObjKey _selectionItemKey;
        private OutlookObjType _selectionItemType;
        private ContextItemProperties _selectedItemProperties;

        /// <summary>
        /// Sequence number of the last Outlook context snapshot looked at; EnsureSelectionCurrent
        /// fetches a snapshot only when Outlook's current number differs from this one.
        /// </summary>
        private int _lastSidebarContextSnapshotSeqNo;
        /// <summary>
        /// Most recent post-processed snapshot for this window, read by DoActionOnCurrentSelection
        /// and by clients through LatestContextSnapshot.
        /// </summary>
        private SidebarOutlookContextSnapshot _latestSidebarContextSnapshot;
        /// <summary>
        /// Snapshot that asks for content work (analyse or note); set by EnsureSelectionCurrent and
        /// consumed exactly once by EnsureContentCurrent.
        /// </summary>
        private SidebarOutlookContextSnapshot _contentRelevantSnapshot;

        /// <summary>
        /// Key of the item whose text is parsed; EnsureContentCurrent resets it on each pass,
        /// taking it from a relevant snapshot or else copying it from the selection key.
        /// </summary>
        private OutlookObjKey _contentItemKey;
        /// <summary>
        /// Source of the text being parsed; only a valid source is ever stored, and its checksum is
        /// what IsContentItemCurrent compares against.
        /// </summary>
        private ContentSource _contentSource;
        /// <summary>
        /// Item that receives parse results; its InstanceID is the document ID that every parse
        /// callback must match.
        /// </summary>
        private ContentItem _contentItem;
        private ContentView _contentView;
        /// <summary>
        /// Runs one parse at a time and also acts as the lock guarding the
        /// check-running-then-cancel sequence in QueueParseDocument and ChangeContentSource.
        /// </summary>
        private readonly ParseProcessThread _parseProcessThread;
        /// <summary>
        /// Single slot for the document to parse after a cancelled run terminates; a newer request
        /// overwrites an older one that has not started yet.
        /// </summary>
        private DocumentContents _pendingDocumentContents;
        /// <summary>
        /// Set only by a Complete parsing state and cleared by any other state, so
        /// ChangeContentItem caches an item only when its parse actually finished.
        /// </summary>
        private bool _documentParseResultCacheable;
        /// <summary>
        /// Because ChangeContentItem clears it before each Store, it holds at most the one most
        /// recently replaced, fully parsed item.
        /// </summary>
        private readonly DocumentParseResultCache _documentParseResultCache;
        /// <summary>
        /// Computes the property flags of a selected item and keeps the list of item keys marked
        /// for data addition.
        /// </summary>
        private readonly CipEvaluator _itemPropertiesEvaluator;
        private ISioClientHostContainer _sioClientHostContainer;

        public ContextItemProperties CurrentSelectedItemProperties
        {
            get { return _selectedItemProperties; }
        }

        public OutlookWindowRef WindowRef
        {
            get { return _windowRef; }
        }

        public ISioContext SioContext
        {
            get { return _sioContext; }
        }

        /// <summary>
        /// Reads through the container's active host without null checks, so the container and its
        /// active host must already be set.
        /// </summary>
        public ISioClient ActiveSioClient
        {
            get { return _sioClientHostContainer.ActiveSioClientHost.SioClient; }
        }

        /// <summary>
        /// Null unless the container is an OutlookMainViewModel, which is the only host type this
        /// property knows how to ask.
        /// </summary>
        public Features AvailableFeatures
        {
            get
            {
                var sioParentVm = _sioClientHostContainer as OutlookMainViewModel;
                return sioParentVm == null ? null : sioParentVm.AvailableFeatures;
            }
        }

        private ReportSelectionViewModel CurrentReportSelectionViewModel
        {
            get
            {
                // Only StandardControlViewModel has ReportSelectionViewModel
                var stdCtrlVm = _sioClientHostContainer.ActiveSioClientHost as StandardControlViewModel; 
                return stdCtrlVm == null ? null : stdCtrlVm.ReportSelectionViewModel;
            }
        }

        /// <summary>
        /// Falls back to NotActive whenever the active host is not a StandardControlViewModel;
        /// EnsureContentCurrent then selects no content source at all.
        /// </summary>
        private ParsingModeType ParsingMode
        {
            get
            {
                ParsingModeType retval = ParsingModeType.NotActive;

                var stdCtrlVm = _sioClientHostContainer.ActiveSioClientHost as StandardControlViewModel;
                if (stdCtrlVm != null)
                    retval = stdCtrlVm.ParsingMode;

                return retval;
            }
        }

        internal ISidebarInOutlookLink SidebarInOutlookLink
        {
            get { return _sidebarInOutlookLink; }
        }

        /// <summary>
        /// Created in the constructor and hooked to four of the manager's events; OnDispose removes
        /// exactly those four handlers.
        /// </summary>
        private readonly SidebarInOutlookLink _sidebarInOutlookLink;
        /// <summary>
        /// Accessor built in the constructor that reads this manager's fields live whenever it is
        /// queried.
        /// </summary>
        private readonly ISioContext _sioContext;

        /// <summary>
        /// Recomputed in ConnectToOutlook only, so it describes the window that was attached there.
        /// </summary>
        public bool IsCurrentWindowWritable
        {
            get { return _windowWritable; }
        }

        /// <summary>
        /// Write-only; moves the ActiveSioClientHostChanged subscription from the old container to
        /// the new one, and assigning the same instance again returns early so the handler is never
        /// hooked twice.
        /// </summary>
        public ISioClientHostContainer SioClientHostContainer
        {
            set
            {
                if (_sioClientHostContainer == value)
                {
                    return;
                }

                if (_sioClientHostContainer != null)
                {
                    _sioClientHostContainer.ActiveSioClientHostChanged -= ActiveSioClientHostChanged;
                }

                _sioClientHostContainer = value;

                if (_sioClientHostContainer != null)
                {
                    _sioClientHostContainer.ActiveSioClientHostChanged += ActiveSioClientHostChanged;
                }
            }
        }

        /// <summary>
        /// The current content view's view model subscribes in ChangeContentSource and unsubscribes
        /// before that view is released.
        /// </summary>
        public event EventHandler<ContentItemChangedEventArgs> ContentItemChangedHandler;
        public event EventHandler<EntitiesParseStageCompleteEventArgs> EntitiesParseStageCompleteHandler;
        public event EventHandler<ParsingStateChangeEventArgs> ParsingStateChangeHandler;
        /// <summary>
        /// Raised only from the CreateNoteFromSelection branch of EnsureContentCurrent, after the
        /// Notes report type has been chosen.
        /// </summary>
        public event EventHandler<EventArgs> ProcessDocumentRequestReceivedHandler;
        public event EventHandler<EventArgs> SelectionChangedHandler;       // Fires when the selection changes
        public event EventHandler<EventArgs> SelectionPropsChangedHandler;  // Fires whenever the selection props change
        public event EventHandler<EventArgs> SnapshotChangedHandler;
        /// <summary>
        /// Raised by ConnectToOutlook once the attached window is known, carrying that window's
        /// type.
        /// </summary>
        public event EventHandler<WindowTypeEventArgs> WindowTypeChangedHandler;

        /// <summary>
        /// Each raise helper checks for subscribers first, because invoking an event with no
        /// handlers would throw on the null delegate.
        /// </summary>
        private void OnContentItemChanged(ContentItemChangedEventArgs args)
        {
            if (ContentItemChangedHandler != null)
                ContentItemChangedHandler(this, args);
        }

        private void OnEntitiesParseStageComplete(EntitiesParseStageCompleteEventArgs args)
        {
            if (EntitiesParseStageCompleteHandler != null)
                EntitiesParseStageCompleteHandler(this, args);
        }

        /// <summary>
        /// Every state change rewrites the cache flag: for example Complete followed by
        /// ChangeContentItem caches the old item, whereas Complete followed by Cancelled leaves the
        /// flag false and nothing is cached.
        /// </summary>
        private void OnParseStateChange(ParsingStateChangeEventArgs args)
        {
            _documentParseResultCacheable = (args.NewParsingState == ParsingState.Complete);

            if (ParsingStateChangeHandler != null)
                ParsingStateChangeHandler(this, args);
        }

        private void OnProcessDocumentRequestReceived(EventArgs args)
        {
            if (ProcessDocumentRequestReceivedHandler != null)
                ProcessDocumentRequestReceivedHandler(this, args);
        }

        private void OnSelectionPropsChanged(EventArgs args)
        {
            if (SelectionPropsChangedHandler != null)
                SelectionPropsChangedHandler(this, args);
        }

        /// <summary>
        /// Props-changed is raised first, so its subscribers are notified of every selection change
        /// as well as of property-only changes.
        /// </summary>
        private void OnSelectionChanged(EventArgs args)
        {
            OnSelectionPropsChanged(args);
            if (SelectionChangedHandler != null)
                SelectionChangedHandler(this, args);
        }

        private void OnSnapshotChanged(EventArgs args)
        {
            if (SnapshotChangedHandler != null)
                SnapshotChangedHandler(this, args);
        }

        private void OnWindowTypeChanged(WindowTypeEventArgs args)
        {
            if (WindowTypeChangedHandler != null)
                WindowTypeChangedHandler(this, args);
        }

        /// <summary>
        /// Forwarded from the host container by ActiveSioClientHostChanged, with this manager as
        /// the sender.
        /// </summary>
        public event EventHandler<EventArgs> ActiveSioClientChanged;

        /// <summary>
        /// Increments the reference count on every call and builds the instance only when none
        /// exists, including after the last Dispose has cleared it.
        /// </summary>
        public static ContextManager GetInstance()
        {
            _refCount++;
            if (_contextManager == null)
                _contextManager = new ContextManager();

            return _contextManager;
        }

        /// <summary>
        /// The cache flag starts false and the snapshot sequence number at zero, so the first
        /// EnsureSelectionCurrent reads any snapshot Outlook already holds unless its number is
        /// also zero.
        /// </summary>
        private ContextManager()
        {
            _parseProcessThread = new ParseProcessThread();
            _pendingDocumentContents = null;
            _documentParseResultCacheable = false;
            _documentParseResultCache = new DocumentParseResultCache();
            _contentRelevantSnapshot = null;

            _lastSidebarContextSnapshotSeqNo = 0;
            _itemPropertiesEvaluator = new CipEvaluator(this);

            // Starts from the placeholder key and an empty property set until the first selection
            // is evaluated.
            _selectionItemKey = DummySelectionItemKey;
            _selectionItemType = OutlookObjType.UNKNOWN;
            _selectedItemProperties = ContextItemProperties.None;

            // The link is constructed with this manager and then subscribed to parsing,
            // document-request, selection and snapshot events.
            _sidebarInOutlookLink = new SidebarInOutlookLink(this);
            ParsingStateChangeHandler += _sidebarInOutlookLink.ParsingStageChanged;
            ProcessDocumentRequestReceivedHandler += _sidebarInOutlookLink.ProcessDocumentRequestReceived;
            SelectionChangedHandler += _sidebarInOutlookLink.SelectionChanged;
            SnapshotChangedHandler += _sidebarInOutlookLink.SnapshotChanged;

            _sioContext = new SioContextAccessor(this);
        }

        #region external event handlers

        /// <summary>
        /// Drops reports from a cancelled run or for a document other than the current item, so
        /// results of an earlier text never reach the current mapping; exceptions are logged rather
        /// than thrown back into the parse callback.
        /// </summary>
        private void ParseReportReceived(object sender, ParseProcessReportArgs reportArgs)
        {
            try
            {
                if (_parseProcessThread.Cancelled)
                    return;

                if ((!IsContentItemCurrent()) || (!_contentItem.InstanceID.Equals(reportArgs.DocID)))
                    return;

                // A null mapping means the item has nowhere to record ranges, so the report is
                // ignored.
                var textRangeToEntityMap = _contentItem.EntityToTextRangeMapping;
                if (textRangeToEntityMap == null)
                    return;

                textRangeToEntityMap.AddTextRangeWithEntities(reportArgs.TextRange, reportArgs.PossibleMatches);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Applies the same cancelled and document-ID filters as ParseReportReceived before passing
        /// the stage result on.
        /// </summary>
        private void ParseStageCompleteReceived(object sender, ParseProcessStageCompleteArgs args)
        {
            if (_parseProcessThread.Cancelled)
                return;

            if ((!IsContentItemCurrent()) || (!_contentItem.InstanceID.Equals(args.DocID)))
                return;

            OnEntitiesParseStageComplete(new EntitiesParseStageCompleteEventArgs(args.FinalStage));
        }

        /// <summary>
        /// On an exception the run is reported as Errored and the method returns before the pending
        /// document is looked at; a cancelled run reports no Complete, because the Cancelled state
        /// was already raised by whoever cancelled it.
        /// </summary>
        private void ParseTerminated(object sender, ParseProcessTerminatedArgs eventArgs)
        {
            if (eventArgs.Exception != null)
            {
                TPLogger.Info(eventArgs.Exception);
                OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Errored));
                return;
            }

            if (!eventArgs.Cancelled)
                OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Complete));

            if (_pendingDocumentContents == null)
                return;

            // The slot is emptied before queuing so that QueueParseDocument can put a newer
            // document there if another run is still active.
            var nextDocumentContents = _pendingDocumentContents;
            _pendingDocumentContents = null;
            QueueParseDocument(nextDocumentContents);
        }

        /// <summary>
        /// If a run is active it is cancelled and the document waits in the pending slot for
        /// ParseTerminated. Example: A is running and B is queued, so A is cancelled, Cancelled is
        /// raised and B is stored; when A terminates as cancelled, B is queued and Processing is
        /// raised.
        /// </summary>
        private void QueueParseDocument(DocumentContents documentContents)
        {
            var parsingResults = ParsingState.Invalid;
            lock (_parseProcessThread)
            {
                if (_parseProcessThread.Running)
                {
                    _parseProcessThread.Cancel();
                    parsingResults = ParsingState.Cancelled;
                    _pendingDocumentContents = documentContents;
                }
            }

            // The event is raised outside the lock so that handlers do not run while the parse
            // thread object is locked.
            if (parsingResults == ParsingState.Cancelled)
            {
                OnParseStateChange(new ParsingStateChangeEventArgs(parsingResults));
                return;
            }

            if (_parseProcessThread != null)
            {
                // The run is keyed by the document ID, which the report and stage handlers compare
                // with the current item's InstanceID.
                var parseProcess = _parseProcessThread.CreateParseProcess(documentContents.DocID, documentContents.Text);
                parseProcess.ReportHandler += ParseReportReceived;
                parseProcess.StageCompleteHandler += ParseStageCompleteReceived;
                parseProcess.TerminationHandler += ParseTerminated;
                _parseProcessThread.Run(parseProcess);
                OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Processing));
            }
        }

        /// <summary>
        /// Leaves an existing registry value untouched; otherwise stores the Notification Icon
        /// feature's IsEnabled flag as a string, and writes nothing if the feature is not found.
        /// </summary>
        private void ControlNotificationIcon()
        {
            if (RegistryHelper.RegistrySettingExists(SettingRegistryPath, NotificationIconRegistryName))
                return;

            var notificationIcon = AvailableFeatures.Fetch("Notification Icon");
            if (notificationIcon != null)
                RegistryHelper.SetRegistryStringSetting(SettingRegistryPath, NotificationIconRegistryName, Convert.ToString(notificationIcon.IsEnabled));
        }

        /// <summary>
        /// True only when both item and source exist and the item's checksum equals the source's
        /// checksum ordinally; after the text is edited the checksums differ and parse results are
        /// ignored.
        /// </summary>
        private bool IsContentItemCurrent()
        {
            if ((_contentItem == null) || (_contentSource == null))
                return false;

            if ((_contentItem.CheckSum == null) || (string.CompareOrdinal(_contentItem.CheckSum, _contentSource.CheckSum) != 0))
                return false;

            return true;
        }

        /// <summary>
        /// Reacts only to checksum changes of the installed, stable source while the window is
        /// visible; an Explorer window drops its content entirely, while an Inspector rebuilds its
        /// content through EnsureContentCurrent.
        /// </summary>
        private void ContentSourceChanged(object sender, CheckSumChangedEventArgs args)
        {
            if ((_contentSource == null) || (_contentSource != sender))
                return;

            if (!_contentSource.Stable)
                return;

            if (_windowRef == null || !WinApi.IsWindowVisible(_windowRef.Handle))
                return;

            if (_windowRef.Type == OutlookHandleType.Explorer)
            {
                ChangeContentSource(null);
                return;
            }

            EnsureContentCurrent();
        }

        #endregion

        #region content management

        /// <summary>
        /// Stamps the item with the local time in the sortable "s" format and with the current
        /// content key as its external key.
        /// </summary>
        private ContentItem CreateContentItem(string checkSum)
        {
            return new ContentItem(checkSum, DateTime.Now.ToString("s"), _windowRef.Type) { ExternalKey = _contentItemKey };
        }

        /// <summary>
        /// Builds a blank item with the source's checksum and keeps it only if the cache can
        /// populate it, so a hit returns an already parsed item.
        /// </summary>
        private ContentItem TryFetchFromCache(ContentSource contentSource)
        {
            if ((contentSource == null) || (!contentSource.Valid))
                return null;

            var retval = CreateContentItem(contentSource.CheckSum);            
            return _documentParseResultCache.Populate(retval) ? retval : null;
        }

        /// <summary>
        /// Tears down in a fixed order, stopping the parse, disposing the source, clearing the item
        /// and releasing the view, then installs the new source only if it is valid; null or
        /// invalid input leaves no content installed.
        /// </summary>
        private void ChangeContentSource(ContentSource contentSource)
        {
            lock (_parseProcessThread) 
            {
                if (_parseProcessThread.Running)
                {
                    _parseProcessThread.Cancel();
                    OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Cancelled));
                }
            }

            if (_contentSource != null)
            {
                // The old source's checksum handler stays attached, but ContentSourceChanged
                // ignores senders other than the installed source.
                _contentSource.Dispose();
                _contentSource = null;
            }

            // ChangeContentItem will handle CipEvaluator and such things if/as necessary
            if (_contentItem != null)
            {
                // Clearing the item through ChangeContentItem is what stores it in the cache when
                // its parse had completed.
                ChangeContentItem(null);
            }

            if (_contentView != null)
            {
                // The view model is unsubscribed before the view is released, so content events no
                // longer reach it.
                ContentItemChangedHandler -= _contentView.ViewModel.ContentItemUpdated;
                _contentView.Release();
                _contentView = null;
            }

            if ((contentSource == null) || (!contentSource.Valid))
                return;

            _contentSource = contentSource;
            _contentSource.CheckSumChangedHandler += ContentSourceChanged;
            _contentView = _contentSource.GetView();
            if (_contentView != null)
            {
                // A new view gets the current report selection model, which is null for hosts
                // other than StandardControlViewModel.
                _contentView.ViewModel.SelectionViewModel = CurrentReportSelectionViewModel;
                if( FactSearchMenuItemConfigFactory.Loaded )
                {
                   _contentView.ViewModel.SearchMenuItemConfig = FactSearchMenuItemConfigFactory.GetConfig();
                }
                ContentItemChangedHandler += _contentView.ViewModel.ContentItemUpdated;
            }

            var cachedContentItem = TryFetchFromCache(contentSource);

            // A cached item is not Empty, which lets LaunchParsing and ResetManualButton report
            // Complete without parsing again.
            var newContentItem = (cachedContentItem != null) ? cachedContentItem : CreateContentItem(_contentSource.CheckSum);
            ChangeContentItem(newContentItem);
        }

        /// <summary>
        /// Returns early when the new item is the same object or equals the current one; otherwise
        /// it swaps the items, caches the previous item if its parse completed, and raises
        /// ContentItemChanged.
        /// </summary>
        private void ChangeContentItem(ContentItem newContentItem)
        {
            if (ReferenceEquals(_contentItem, newContentItem))
                return;

            if ((_contentItem != null) && (newContentItem != null) && _contentItem.Equals(newContentItem))
                return;

            var previousContentItem = _contentItem;
            _contentItem = newContentItem;

            // The flag is reset after use so that a later swap cannot store a second item from the
            // same completed parse.
            if (_documentParseResultCacheable)
            {
                if (previousContentItem != null)
                {
                    _documentParseResultCache.Clear();
                    _documentParseResultCache.Store(previousContentItem);
                }

                _documentParseResultCacheable = false;
            }

            // Raise the ContentItemChanged event only if the refs are actually not _the same_,
            // even if they are equally valued.
            if (!ReferenceEquals(previousContentItem, newContentItem))
                OnContentItemChanged(new ContentItemChangedEventArgs(previousContentItem, newContentItem));
        }

        /// <summary>
        /// Called as the confirmation function once the source is stable: Invalid when nothing
        /// could be installed, Complete for a cached item, otherwise a new parse is queued.
        /// </summary>
        private void LaunchParsing(ContentSource contentSource)
        {
            ChangeContentSource(contentSource);
            if ((_contentSource == null) || (_contentItem == null))
            {
                OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Invalid));
                return;
            }

            if (!_contentItem.Empty)
            {
                // The document contents had to already have been fetched from the DocumentParseResultCache
                OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Complete));
                return;
            }

            // The item's InstanceID becomes the document ID that the parse callbacks check.
            var contents = new DocumentContents(_contentItem.InstanceID, _contentSource.Text);
            QueueParseDocument(contents);
        }

        /// <summary>
        /// Installs the source without starting a parse, reporting Complete when the cache already
        /// supplied results and Invalid otherwise.
        /// </summary>
        private void ResetManualButton(ContentSource contentSource)
        {
            ChangeContentSource(contentSource);
            if ((_contentItem != null) && (!_contentItem.Empty))
            {
                // The document contents had to already have been fetched from the DocumentParseResultCache
                OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Complete));
                return;
            }
            OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Invalid));
        }

        /// <summary>
        /// Clears the current content and reports Checking first; the source later passes itself to
        /// the given function once it reports stable.
        /// </summary>
        private void LaunchContentUpdateChecking(ContentSource contentSource, ContentSourceConfirmationFunc postSelectionUpdateFunc)
        {
            ChangeContentSource(null);
            OnParseStateChange(new ParsingStateChangeEventArgs(ParsingState.Checking));
            contentSource.AwaitStable(postSelectionUpdateFunc);
        }

        /// <summary>
        /// Builds a source for the current content key, preferring the Word editor when its window
        /// is visible and falling back to the item's plain text, then always goes through
        /// LaunchParsing whatever the parsing mode.
        /// </summary>
        public void ParseCurrentContent()
        {
            var outlookApp = Globals.OutlookApplication;
            if ((outlookApp == null) || (_contentItemKey == null))
                return;

            ContentSource contentSource = null;
            // The plain text is read inside the using block, before the fetched Outlook object is
            // disposed.
            using (var outlookObj = outlookApp.FetchObject(_contentItemKey))
            {
                if (outlookObj == null)
                    return;

                if (_windowRef != null)
                {
                    var editorWindow = OutlookWindowDetector.GetEditorWindow(_windowRef.Handle);
                    if ((editorWindow != null) && WinApi.IsWindowVisible(editorWindow.Handle))
                        contentSource = new WordEditorContentSource(_windowRef);
                }

                if (contentSource == null)
                {
                    var outlookItem = outlookObj as OutlookItem;
                    if (outlookItem != null)
                        contentSource = new PlainTextContentSource(outlookItem.PlainTextContent);
                }
            }

            if (contentSource == null)
                return;

            LaunchContentUpdateChecking(contentSource, LaunchParsing);
        }

        #endregion

        #region internal behavior

        /// <summary>
        /// Subscribes to snapshots and enables Inspector-close notification, then picks the window
        /// from Outlook's last snapshot or, failing that, the active window; all remaining setup
        /// runs only when the application is available and a window was found.
        /// </summary>
        private void ConnectToOutlook()
        {
            try
            {
                var outlookApp = Globals.OutlookApplication;
                outlookApp.ContextSnapshotTakenHandler += ContextSnapshotTakenHandler;
                if (!outlookApp.IsNotifyEnabled(OutlookApplication.OutlookApplicationEvent.InspectorClose))
                    outlookApp.SetNotify(OutlookApplication.OutlookApplicationEvent.InspectorClose, true);

                var contextSnapshot = outlookApp.FetchLastContextSnapshot();
                _windowRef = contextSnapshot != null ? contextSnapshot.WindowRef : null;
                if (_windowRef == null)
                    _windowRef = OutlookWindowDetector.GetActiveWindow(WantedComponent.Any, WantedSubComponent.Any);

                if (AppDependentObjectFactory.IsAppAvailable && (_windowRef != null))
                {
                    OnWindowTypeChanged(new WindowTypeEventArgs(_windowRef.Type));

                    _outlookMonitor = AppDependentObjectFactory.NewOutlookMonitor();
                    _outlookMonitor.PreviewerWindowChanged += PreviewerWindowChanged;
                    _outlookMonitor.ParentWindowRef = _windowRef;
                    _outlookMonitor.SelectionChanged += SelectionChanged;
                    _outlookMonitor.SelectionStateChanged += SelectionStateChanged;
                    // Writability defaults to false and is set only for Inspector windows in
                    // composition mode.
                    _windowWritable = false;

                    if (_windowRef.Type == OutlookHandleType.Inspector)
                    {
                        _windowWritable = outlookApp.IsInspectorInCompositionMode(_windowRef.Handle);
                        outlookApp.AdviseInspector(_windowRef);                        
                    }

                    // The selection is refreshed first because EnsureContentCurrent takes the
                    // content key from the selection key; content is built on connect only for
                    // Inspector windows.
                    EnsureSelectionCurrent();
                    if (_windowRef.Type == OutlookHandleType.Inspector)
                    {
                        EnsureContentCurrent();
                    }
                    ControlNotificationIcon();
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// Clears the selection while the window and monitor still exist, since DoChangeSelection
        /// may reset the monitor's selection source for an Inspector; the window reference is
        /// cleared last.
        /// </summary>
        private void DisconnectFromOutlook()
        {
            try
            {
                ChangeSelection(null);

                if (_outlookMonitor != null)
                {
                    _outlookMonitor.SelectionStateChanged -= SelectionStateChanged;
                    _outlookMonitor.SelectionChanged -= SelectionChanged;
                    _outlookMonitor.PreviewerWindowChanged -= PreviewerWindowChanged;
                    _outlookMonitor.Dispose();
                    _outlookMonitor = null;
                }

                var outlookApp = Globals.OutlookApplication;
                if (outlookApp != null)
                {
                    outlookApp.ContextSnapshotTakenHandler -= ContextSnapshotTakenHandler;
                    if (outlookApp.IsNotifyEnabled(OutlookApplication.OutlookApplicationEvent.InspectorClose))
                        outlookApp.SetNotify(OutlookApplication.OutlookApplicationEvent.InspectorClose, false);
                }

                _windowRef = null;
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// Marks the selected item for data addition; an Inspector re-evaluates the same item in
        /// place, while other windows open the item and then post a show-in-current-window request
        /// on the dispatcher.
        /// </summary>
        public void AddResearchDataToCurrentSelection()
        {
            if (_selectionItemKey == null)
                return;

            // A copy is taken because ChangeSelection(null) below sets the selection key to null.
            var itemKey = new OutlookObjKey(_selectionItemKey);
            _itemPropertiesEvaluator.MarkAsIntendedForAddition(itemKey);

            if (_windowRef.Type == OutlookHandleType.Inspector)
            {
                // Selecting null first is required, because ChangeSelection with the unchanged key
                // would return at its no-change check and skip re-evaluation.
                ChangeSelection(null);
                ChangeSelection(itemKey);
                return;
            }

            var outlookApp = Globals.OutlookApplication;
            if (outlookApp == null)
                return;

            var showItem = false;
            using (var outlookObj = outlookApp.FetchObject(itemKey))
            {
                var outlookItem = outlookObj as OutlookItem;
                if (outlookItem != null)
                    showItem = outlookItem.Show();
            }

            if (showItem)
            {
                // Delay an activateOutlookRequired event to ensure the order of blocks is appropriate:
                // - ErrorBlock, then AddResearch
                SidebarUtilities.InvokeOnDispatcher( () =>
                    {
                        // Make it plain we're not checking for a successful delivery, here; utilize
                        //   CoiEventImplClass rather than CoiEventHandler
                        var ctrlCoiEvent = new Interop.CoiEvent.CoiEventImplClass() as Interop.CoiDirector.ICoiEvent;
                        if (ctrlCoiEvent != null)
                        {
                            ctrlCoiEvent.ActionID = "Sidebar.ShowInCurrentWindow";
                            Globals.CoiDirector.PostCoiEvent(ctrlCoiEvent);
                        }
                    }, DispatcherPriority.ApplicationIdle);
            }
        }

        /// <summary>
        /// Clears only the two data-addition flags and raises props-changed only if one was set:
        /// for example Allowed plus IsSubjectOfEditor becomes IsSubjectOfEditor alone; the next
        /// selection evaluation recomputes all flags.
        /// </summary>
        public void IgnoreResearchDataOnSelection()
        {
            var currentSelectedItemProperties = _selectedItemProperties;
            var newSelectedItemProperties = currentSelectedItemProperties & ~(ContextItemProperties.DataAdditionRequestAvailable | ContextItemProperties.DataAdditionAllowed);
            if (currentSelectedItemProperties != newSelectedItemProperties)
            {
                _selectedItemProperties = newSelectedItemProperties;
                OnSelectionPropsChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Has no effect unless the attached window is an Explorer.
        /// </summary>
        public void SwitchToCalendarModule()
        {
            if (_windowRef.Type != OutlookHandleType.Explorer)
                return;

            // Switch Outlook's calendar to Calendar module/view. The following code works even when
            // Outlook's current module is Calendar.
            var outlookApp = Globals.OutlookApplication;
            if (outlookApp != null)
                outlookApp.SwitchExplorerToCalendarModule(_windowRef);
        }

        /// <summary>
        /// Any existing connection is stopped first, so calling this twice does not leave duplicate
        /// Outlook subscriptions.
        /// </summary>
        public void StartExternalEventHandlers()
        {
            if (_windowRef != null)
                StopExternalEventHandlers();

            ConnectToOutlook();
            ConnectionMonitor.AddEventHandlerAndFire(OnConnectionStatusChanged);

            // Fire SelectionChanged event that "SelectionStateChanged event" may activate Addin free overhead API.
            if (_windowRef != null && _outlookMonitor != null)
            {
                _outlookMonitor.ResetSelection(1);
            }
        }

        /// <summary>
        /// Content is torn down first so a running parse is cancelled before the window goes away;
        /// the placeholder key is then restored for the next connection.
        /// </summary>
        public void StopExternalEventHandlers()
        {
            ChangeContentSource(null);
            ConnectionMonitor.ConnectionStatusChanged -= OnConnectionStatusChanged;
            DisconnectFromOutlook();

            _selectionItemKey = DummySelectionItemKey;
            _selectionItemType = OutlookObjType.UNKNOWN;
        }

        /// <summary>
        /// Resets the selection state, then evaluates the item's properties; an item flagged as
        /// subject of a data-addition request is removed from the addition list, so that mark is
        /// used once.
        /// </summary>
        private void DoChangeSelection(OutlookItem item)
        {
            _selectionItemKey = null;
            _selectionItemType = OutlookObjType.UNKNOWN;

            _selectedItemProperties = ContextItemProperties.None;
            if (item != null)
            {
                // Writability is passed in, so the same item can get different flags in a
                // composing Inspector and in a read-only window.
                _selectedItemProperties = _itemPropertiesEvaluator.Evaluate(item, _windowWritable);
                if (_selectedItemProperties.HasFlag(ContextItemProperties.SubjectOfRequestDataAdditionRequest))
                    _itemPropertiesEvaluator.RemoveFromAdditionList(item.Key);

                _selectionItemKey = item.Key;
                _selectionItemType = item.Type;
            }

            // ForceSelectionSourceCleanup
            if (_windowRef != null && _windowRef.Type == OutlookHandleType.Inspector && _selectionItemKey == null)
            {
                if (_outlookMonitor.SelectionSource != null)
                    _outlookMonitor.SelectionSource = null;
            }

            // Raised between the two Inspector blocks, after a stale selection source is cleared
            // and before a new one is installed.
            OnSelectionChanged(EventArgs.Empty);

            // Allow OutlookMonitor to check if the selected item's composite wordEditorHandle is still valid.
            if (_windowRef != null && _windowRef.Type == OutlookHandleType.Inspector && _selectionItemKey != null)
            {
                // A selection source is installed only when none exists, so a selection change
                // within the same Inspector keeps the existing one.
                if (_outlookMonitor.SelectionSource == null)
                {
                    Debug.WriteLine("Set ContextInspectorSelectionSource");
                    _outlookMonitor.SelectionSource = new ContextInspectorSelectionSource(_windowRef, _selectionItemKey);                    
                }                
            }
        }

        /// <summary>
        /// Returns when the selection did not change, either null to null or keys whose CompareTo
        /// gives zero; otherwise it fetches the object, and anything that is not an OutlookItem,
        /// null included, is treated as no selection.
        /// </summary>
        private void ChangeSelection(OutlookObjKey itemKey)
        {
            // Note: the two checks of for null-ity are there to optimize the case of
            // NO change in selection from the non-existant state to the non-existant state
            if (((itemKey == null) && (_selectionItemKey == null)) ||
                ((itemKey != null) && (_selectionItemKey != null) && (_selectionItemKey.CompareTo(itemKey) == 0)))
            {
                return;
            }

            if (Globals.OutlookApplication == null)
                return;

            using (var outlookObj = Globals.OutlookApplication.FetchObject(itemKey))
            {
                DoChangeSelection(outlookObj as OutlookItem);
            }
        }

        /// <summary>
        /// Rewrites LaunchEventCalendarInterface into ProcessLink with sub-ID CalendarSubscription
        /// and source=outlookUi, taking the anchor from the last or custom link chosen by the
        /// startup setting; every other snapshot is copied unchanged.
        /// </summary>
        private static SidebarOutlookContextSnapshot PostProcessSnapshot(SidebarOutlookContextSnapshot originalSnapshot)
        {
            // If it is "LaunchEventCalendarInterface" ProcessLink:CalendarSubscription, let it change Anchor and Report value by current options
            if (String.CompareOrdinal(originalSnapshot.ActionId, "LaunchEventCalendarInterface") == 0)
            {
                // default
                var newActionArgs = new NameValueCollection(1) {{"source", "outlookUi"}};
                NameValueCollection availSyvarelLink = null;

                switch (OutlookSidebarSettings.OnStartup.Value)
                {
                    case OnStartupType.LastCommand:
                        availSyvarelLink =
                            HttpUtilities.ParseQueryString(OutlookSidebarSettings.LastSyvarelLink.Value);
                        break;
                    case OnStartupType.CustomCommand:
                        availSyvarelLink =
                            HttpUtilities.ParseQueryString(OutlookSidebarSettings.CustomSyvarelLink.Value);
                        break;
                    default:
                        break;
                }

                // The new arguments contain only "source", so their report value is null and the
                // anchor is copied only when the stored link has no report parameter either.
                if (availSyvarelLink != null && String.CompareOrdinal(availSyvarelLink[ReportKey], newActionArgs[ReportKey]) == 0)
                {
                    newActionArgs.Add(HttpUtilities.AnchorKey, availSyvarelLink[HttpUtilities.AnchorKey]);
                }

                // Re-generate Snapshot
                return new SidebarOutlookContextSnapshot(originalSnapshot.ObjKey, originalSnapshot.WindowRef, "ProcessLink", "CalendarSubscription", newActionArgs);
            }

            return new SidebarOutlookContextSnapshot( originalSnapshot );
        }

        /// <summary>
        /// Exact, case-sensitive match against the two action IDs that require content work.
        /// </summary>
        private static bool IsSnapshotContextRelevant(string actionId)
        {
            var postSelectionActions = new string[] 
            { 
                "AnalyzeTextOfSelection", 
                "CreateNoteFromSelection"
            };

            foreach (var postSelectionAction in postSelectionActions)
            {
                if (String.CompareOrdinal(postSelectionAction, actionId) == 0)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Runs the snapshot's action only when a snapshot exists and the sidebar link reports
        /// hooked events.
        /// </summary>
        private void DoActionOnCurrentSelection()
        {
            var hasSidebarInOutlookLink = SidebarInOutlookLink.HookedEvents != 0;

            if (_latestSidebarContextSnapshot != null && hasSidebarInOutlookLink)
            {
                SidebarOutlookContextSnapshot.ProcessSnapshotAction(_latestSidebarContextSnapshot);
            }
        }

        /// <summary>
        /// With no window or application the selection is cleared. A new snapshot for this window
        /// is post-processed once: content-relevant ones are saved for EnsureContentCurrent,
        /// ProcessLink with a sub-ID may switch to Calendar and refreshes the sidebar, and
        /// ShowAndAction defers its action until after the selection update.
        /// </summary>
        private void EnsureSelectionCurrent()
        {
            SidebarOutlookApplication outlookApp = null;
            if (_windowRef != null)
                outlookApp = Globals.OutlookApplication;

            if (outlookApp == null)
            {
                ChangeSelection(null);
                return;
            }

            var seqNo = outlookApp.GetLastContextSnapshotSeqNo();
            bool doActionOnSelection = false;
            if (_lastSidebarContextSnapshotSeqNo != seqNo)
            {
                bool forceRefreshSidebar = false;
                var contextSnapshot = outlookApp.FetchContextSnapshot(seqNo);
                // The sequence number is recorded even when the snapshot belongs to another
                // window, so that snapshot is not fetched again.
                if ((contextSnapshot != null) && (_windowRef.Handle == contextSnapshot.WindowRef.Handle))
                {
                    var latestSidebarContextSnapshot = PostProcessSnapshot(contextSnapshot);

                    if (IsSnapshotContextRelevant(latestSidebarContextSnapshot.ActionId))
                    {
                        _contentRelevantSnapshot = latestSidebarContextSnapshot;
                    }
                    else
                    {
                        if (String.CompareOrdinal(latestSidebarContextSnapshot.ActionId, "ProcessLink") == 0)
                        {
                            if (!String.IsNullOrWhiteSpace(latestSidebarContextSnapshot.ActionSubId))
                            {
                                if (String.CompareOrdinal(latestSidebarContextSnapshot.ActionSubId, "CalendarSubscription") == 0)
                                    SwitchToCalendarModule();

                                forceRefreshSidebar = true;
                            }
                        }
                        else if (String.CompareOrdinal(latestSidebarContextSnapshot.ActionId, "ShowAndAction") == 0)
                        {
                            doActionOnSelection = true;
                        }

                        // For snapshots that are not content-relevant the timed event ends here,
                        // on dispatcher idle; content-relevant ones end in EnsureContentCurrent.
                        SidebarUtilities.InvokeOnDispatcher( () =>
                            {
                                TimedEvents.End(contextSnapshot.ActionId);
                            }, DispatcherPriority.ApplicationIdle);
                    }

                    // Stored for every snapshot of this window, content-relevant or not.
                    _latestSidebarContextSnapshot = latestSidebarContextSnapshot;
                    if (forceRefreshSidebar)
                    {
                        OnSnapshotChanged(EventArgs.Empty);        
                    }
                                 
                }

                _lastSidebarContextSnapshotSeqNo = seqNo;
            }

            // The selection is always refreshed, whether or not a new snapshot was read.
            var selectionKey = outlookApp.FetchCurrentObjKey(_windowRef);
            ChangeSelection(selectionKey);

            if (doActionOnSelection)
            {
                // Should check after change in selection
                DoActionOnCurrentSelection();
            }
        }

        /// <summary>
        /// Skips while the installed source is still settling. It then rebuilds the content key
        /// from a pending relevant snapshot or from the selection and chooses a Word editor or
        /// plain-text source according to parsing mode, with AnalyzeTextOfSelection forcing a parse
        /// even in Manual mode.
        /// </summary>
        private void EnsureContentCurrent()
        {
            if ((_contentSource != null) && (!_contentSource.Stable))
                return;

            var outlookApp = Globals.OutlookApplication;
            if (outlookApp == null)
                return;

            // Reset so that a pass with neither a snapshot nor a selection ends up with no content
            // key and no source.
            _contentItemKey = null;
            Action actionLaterOnDispatcher = null;

            var applyDefaultContentSource = true;
            var startParsingIfParsingModeAllows = false;

            // Process snapshot sent by sidebarInOutlookLink.
            // If it is "AnalyzeTextOfSelection" or "CreateNoteFromSelection" ProcessLink:, Let it know this need
            //   content parsing
            if (_contentRelevantSnapshot != null)
            {
                // The snapshot is taken out of the field before use, so it drives at most one
                // content pass.
                var contentRelevantSnapshot = _contentRelevantSnapshot;
                _contentRelevantSnapshot = null;

                if ((contentRelevantSnapshot != null) && (_windowRef.Handle == contentRelevantSnapshot.WindowRef.Handle))
                {
                    if (String.CompareOrdinal(contentRelevantSnapshot.ActionId, "AnalyzeTextOfSelection") == 0)
                    {
                        _contentItemKey = contentRelevantSnapshot.ObjKey;
                        startParsingIfParsingModeAllows = true;
                    }

                    else if (String.CompareOrdinal(contentRelevantSnapshot.ActionId, "CreateNoteFromSelection") == 0)
                    {
                        _contentItemKey = contentRelevantSnapshot.ObjKey;

                        // The Notes request is deferred to the end of this method so that it
                        // follows the content source decision made below.
                        if (CurrentReportSelectionViewModel != null)
                        {
                            actionLaterOnDispatcher = () =>
                                {
                                    CurrentReportSelectionViewModel.SelectedEntityAndReportType =
                                        Tuple.Create<Entity, string, string>(null, "Notes", null);

                                    OnProcessDocumentRequestReceived(EventArgs.Empty);
                                };
                        }
                    }

                    // Since the snapshot has already been taken care of, let's handle the associated action end here in case
                    // the associated actions are not performed.
                    if (_contentItemKey != null)
                    {
                        Debug.WriteLine(
                            String.Format(
                                "_outlook.CurrentSelectedItemKey:{0}/{1}",
                                _selectionItemKey != null ? _selectionItemKey.EntryID : "null",
                                _selectionItemKey != null ? _selectionItemKey.StoreID : "null"));
                        Debug.WriteLine(
                            String.Format(
                                "contextSnapshot.ObjKey:{0}/{1}",
                                contentRelevantSnapshot.ObjKey.EntryID,
                                contentRelevantSnapshot.ObjKey.StoreID));
                        // If the snapshot's item is not the current selection, the editor window
                        // shows a different item, so only that item's plain text is used.
                        applyDefaultContentSource = (_selectionItemKey != null) && _selectionItemKey.Equals(contentRelevantSnapshot.ObjKey);
                    }

                    SidebarUtilities.InvokeOnDispatcher( () =>
                        {
                            TimedEvents.End(contentRelevantSnapshot.ActionId);
                        }, DispatcherPriority.ApplicationIdle);
                }
            }

            // if content parsing is not requested by any relevant snapshot, set it by current selection
            if ((_selectionItemKey != null) && (_contentItemKey == null) && (_windowRef != null))
                _contentItemKey = new OutlookObjKey(_selectionItemKey);

            var DocParsingMode = this.ParsingMode;
            
            ContentSource contentSource = null;

            // If DocParsingMode is NotActive, parsing should not be started at all.
            // Besides, if the current selection does not exist, this object key would be null.
            if ((DocParsingMode != ParsingModeType.NotActive) && (_contentItemKey != null))
            {
                using (OutlookObj outlookObj = outlookApp.FetchObject(_contentItemKey))
                {
                    if (outlookObj != null)
                    {
                        if (_windowRef != null && applyDefaultContentSource)
                        {
                            var editorWindow = OutlookWindowDetector.GetEditorWindow(_windowRef.Handle);
                            if (editorWindow != null && WinApi.IsWindowVisible(editorWindow.Handle))
                                contentSource = new WordEditorContentSource(_windowRef);
                        }

                        if (contentSource == null)
                        {
                            var outlookItem = outlookObj as OutlookItem;
                            if (outlookItem != null)
                                contentSource = new PlainTextContentSource(outlookItem.PlainTextContent);
                        }
                    }
                }
            }

            if (contentSource != null)
            {
                if ((DocParsingMode == ParsingModeType.Automatic) || startParsingIfParsingModeAllows)
                {
                    LaunchContentUpdateChecking(contentSource, LaunchParsing);
                }
                else if (DocParsingMode == ParsingModeType.Manual)
                {
                    // Manual mode re-checks stability only for items whose contents were cached
                    // before; otherwise the reset runs immediately on the unchecked source.
                    var updateFn = new ContentSourceConfirmationFunc(ResetManualButton);
                    if (_documentParseResultCache.WasObjectContentsPreviouslyCached(_contentItemKey))
                        LaunchContentUpdateChecking(contentSource, updateFn);
                    else
                        updateFn(contentSource);
                }
            }
            else
            {
                // No source means any previous content is removed, for example when parsing is
                // NotActive or nothing is selected.
                ChangeContentSource(null);
            }
            
            // Runs last, after the content decision above has been made.
            if (actionLaterOnDispatcher != null)
                actionLaterOnDispatcher();
        }

        #endregion

        #region event handlers

        /// <summary>
        /// Resets the monitor's selection when Outlook takes a new context snapshot, so the
        /// following selection pass can read it through EnsureSelectionCurrent.
        /// </summary>
        private void ContextSnapshotTakenHandler(object sender, EventArgs eventArgs)
        {
            if (_outlookMonitor != null)
                _outlookMonitor.ResetSelection(1);
        }

        /// <summary>
        /// Selection is refreshed before content, since content depends on the selection key;
        /// exceptions are logged so they stay inside this handler.
        /// </summary>
        private void SelectionChanged(object sender, SelectionChangedEventArgs args)
        {
            try
            {
                if (_windowRef == null)
                    return;

                EnsureSelectionCurrent();
                EnsureContentCurrent();
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// When a selected appointment's recurrence was modified, the recurrence is synced and the
        /// item re-evaluated directly, bypassing ChangeSelection, whose no-change check would skip
        /// the unchanged key.
        /// </summary>
        private void SelectionStateChanged(object sender, EventArgs args)
        {
            try
            {
                if ((_windowRef == null) || (_selectionItemKey == null))
                    return;

                using (var outlookObj = Globals.OutlookApplication.FetchObject(_selectionItemKey))
                {
                    var outlookAppointment = outlookObj as OutlookAppointment;
                    if (outlookAppointment != null)
                    {
                        if (outlookAppointment.HasRecurrenceBeenModified)
                        {
                            outlookAppointment.SyncRecurrence();
                            DoChangeSelection(outlookAppointment);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// Hides the content view while a replacement previewer window exists and shows it again
        /// when the replacement is null.
        /// </summary>
        private void PreviewerWindowChanged(object sender, OutlookWindowReplacedEventArgs e)
        {
            if (_contentView != null)
            {
                _contentView.ViewModel.Hidden = (e.WindowRef != null);
            }
        }

        private void ActiveSioClientHostChanged(object sender, EventArgs eventArgs)
        {
            if (ActiveSioClientChanged != null)
            {
                ActiveSioClientChanged(this, EventArgs.Empty);
            }
        }

        private void OnConnectionStatusChanged(object sender, ConnectionStatusChangedEventArgs e)
        {
            try
            {
                _isConnected = e.IsConnected;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Stops all Outlook work, unhooks the four link handlers added in the constructor and
        /// clears the static instance so the next GetInstance builds a new one.
        /// </summary>
        private void OnDispose()
        {
            StopExternalEventHandlers();
            
            // unhook internal handler
            if (_sidebarInOutlookLink != null)
            {
                SnapshotChangedHandler -= _sidebarInOutlookLink.SnapshotChanged;
                SelectionChangedHandler -= _sidebarInOutlookLink.SelectionChanged;
                ProcessDocumentRequestReceivedHandler -= _sidebarInOutlookLink.ProcessDocumentRequestReceived;
                ParsingStateChangeHandler -= _sidebarInOutlookLink.ParsingStageChanged;
            }

            _contextManager = null;
        }

        /// <summary>
        /// Example: two GetInstance calls leave the count at 2, the first Dispose only decrements
        /// it, the second reaches 0 and tears down, and any further Dispose is ignored.
        /// </summary>
        public void Dispose()
        {
            if (_refCount <= 0)
                return;

            _refCount--;
            if (_refCount == 0)
                OnDispose();
        }
        #endregion

        #region local events
        /// <summary>
        /// Read-only view whose properties read the manager's fields on each access, so values
        /// follow later selection and content changes.
        /// </summary>
        public class SioContextAccessor : ISioContext
        {
            private readonly ContextManager _manager;
            public SioContextAccessor(ContextManager manager)
            {
                _manager = manager;
            }

            public bool IsOnline
            {
                get { return _manager._isConnected; }
            }

            public SidebarOutlookContextSnapshot LatestContextSnapshot
            {
                get { return _manager._latestSidebarContextSnapshot; }
            }

            public OutlookObjKey CurrentSelectedItemKey
            {
                get { return _manager._selectionItemKey; }
            }

            public OutlookObjType CurrentSelectedItemType
            {
                get { return _manager._selectionItemType; }
            }

            public OutlookObjKey CurrentContentItemKey
            {
                get { return _manager._contentItemKey; }
            }

            public IList<IEntity> CurrentMatchedEntities
            {
                get
                {
                    // Null when no content item exists; otherwise the entities recorded so far by
                    // the parse reports.
                    return _manager._contentItem == null ? null : _manager._contentItem.EntityToTextRangeMapping.ListOfEntities;
                }
            }
            /// <summary>
            /// True when the IsSubjectOfEditor flag is set in the current selection's properties.
            /// </summary>
            public bool IsSelectionSubjectOfEditor
            {
                get { return (_manager._selectedItemProperties & ContextItemProperties.IsSubjectOfEditor) != ContextItemProperties.None; }
            }

            /// <summary>
            /// Asked of Outlook on every read, using the attached window; null when no application
            /// object is available.
            /// </summary>
            public OutlookObjKey CurrentFolder
            {
                get
                {
                    var outlookApp = Globals.OutlookApplication;
                    return outlookApp == null ? null : outlookApp.FetchCurrentObjContainerKey(_manager._windowRef);
                }
            }

            public OutlookWindowRef CurrentWindow
            {
                get { return _manager._windowRef; }
            }
        }

        /// <summary>
        /// Passed with each stage completion; FinalStage is copied from the parse process's stage
        /// arguments.
        /// </summary>
        public class EntitiesParseStageCompleteEventArgs : EventArgs
        {
            private readonly bool _finalStage;

            public bool FinalStage
            {
                get { return _finalStage; }
            }

            public EntitiesParseStageCompleteEventArgs( bool finalStage )
            {
                _finalStage = finalStage;
            }
        }

        /// <summary>
        /// Invalid: nothing to parse; Checking: waiting for a stable source; Processing: run
        /// started; then Cancelled, Errored or Complete, and only Complete enables caching.
        /// </summary>
        public enum ParsingState { Invalid, Checking, Processing, Cancelled, Errored, Complete }

        public class ParsingStateChangeEventArgs : EventArgs
        {
            public ParsingState NewParsingState { get; private set; }

            public ParsingStateChangeEventArgs(ParsingState newParsingState)
            {
                NewParsingState = newParsingState;
            }
        }

        public class WindowWritableEventArgs : EventArgs
        {
            public bool WindowWritable { get; private set; }

            public WindowWritableEventArgs(bool windowWritable)
            {
                WindowWritable = windowWritable;
            }
        }

        public class WindowTypeEventArgs : EventArgs
        {
            public OutlookHandleType WindowType { get; private set; }

            public WindowTypeEventArgs(OutlookHandleType windowType)
            {
                WindowType = windowType;
            }
        }

        /// <summary>
        /// Static singleton and its reference count, changed only by GetInstance, Dispose and
        /// OnDispose.
        /// </summary>
        private static ContextManager _contextManager = null;
        private static int _refCount;
        #endregion
    }
}
