using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.CompatibilityOptimizer;
using Microsoft.Office.Interop.Outlook;
using System;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Text;
using Exception = System.Exception;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// This is a wrapper class to simplify the interface to Outlook
    /// </summary>
    public class OutlookApplication : OfficeApplication
    {
        /// <summary>
        /// Window class that the Hwnd getter searches for among top-level windows; GetOfficeAppInfo
        /// also reports it.
        /// </summary>
        private const string MainWindowClassName = @"rctrl_renwnd32";
        /// <summary>
        /// Message of the exception that Hwnd raises when the search runs out of matching windows;
        /// the same getter catches it.
        /// </summary>
        private const string NoSupportWindowsMsg = "No supported windows found.";
        // ReSharper disable InconsistentNaming
        public const string ReminderPropName = @"x-belrevo-utilities-reminder";
        public const string StatusPropName = @"x-belrevo-utilities-status";
        // ReSharper restore InconsistentNaming
        private const string TimeStampFormat = @"yyyyMMddHHmmss";

        private const string PendingTrackerUserPropertyKey = "osb-pending-tracker";

        /// <summary>
        /// GWL_EXSTYLE index for GetWindowLongPtr, so Hwnd reads the extended window style of each
        /// candidate window.
        /// </summary>
        private const int GwlExStyle = -20;
        /// <summary>
        /// WS_EX_APPWINDOW bit; Hwnd accepts only a window of the main class that has this bit set
        /// and skips others of the same class.
        /// </summary>
        private const long WsExAppWindow = 0x40000L;

        /// <summary>
        /// Raised when an explorer handler reports activation, and also when notification starts
        /// for an explorer window that is already enabled and visible.
        /// </summary>
        public event EventHandler<OutlookExplorerActivatedArgs> ExplorerActivated;
        /// <summary>
        /// Raised when an explorer handler reports its subject closing; the handler's own Closed
        /// event is handled separately and only drops it from the map.
        /// </summary>
        public event EventHandler<OutlookExplorerClosedArgs> ExplorerClosed;
        /// <summary>
        /// Raised with the explorer's window handle only; subscribers call FetchCurrentObjKey with
        /// that handle to learn what is now selected.
        /// </summary>
        public event EventHandler<OutlookExplorerSelectionChangedArgs> ExplorerSelectionChanged;
        /// <summary>
        /// Raised on inspector activation, including the immediate activation sent for an inspector
        /// that is already visible when notification starts.
        /// </summary>
        public event EventHandler<OutlookInspectorActivatedArgs> InspectorActivated;
        /// <summary>
        /// Raised after InspectorHandler_SubjectClose has tried to record a persistent key for the
        /// closing inspector.
        /// </summary>
        public event EventHandler<OutlookInspectorClosedArgs> InspectorClosed;

        /// <summary>
        /// Selects which family of window events SetNotify and IsNotifyEnabled act on.
        /// </summary>
        public enum OutlookApplicationEvent
        {
            ExplorerEvents = 1,
            InspectorEvents = 2,
            // The Outlook pane's (019) name: an inspector closing is one of the inspector's events.
            InspectorClose = InspectorEvents,
        };

        /// <summary>
        /// True only for instances created by StartNewOutlookInstance; the public constructor and
        /// GetActiveApplication leave it false.
        /// </summary>
        public bool LaunchedProgrammatically { get; private set; }

        /// <summary>
        /// Typed view of the base class's OfficeApp; it is null after Quit clears OfficeApp, or
        /// when OfficeApp is not an Outlook Application.
        /// </summary>
        protected Microsoft.Office.Interop.Outlook.Application OutlookApp => OfficeApp as Microsoft.Office.Interop.Outlook.Application;

        /// <summary>
        /// Starts with empty handler, item-cache and persistent-key maps; the first sweep of the
        /// persistent-key map is not allowed until InspectorPersistentKeyMapCleanupSpan has passed.
        /// </summary>
        public OutlookApplication(Microsoft.Office.Interop.Outlook.Application app) : base(app) 
        {
           _itemCache = new System.Collections.Generic.Dictionary<OutlookObjKey, OutlookObj>();
           LaunchedProgrammatically = false;
           _explorerHandlers = new System.Collections.Generic.Dictionary<IntPtr, OutlookExplorerHandler>();
           _inspectorHandlers = new System.Collections.Generic.Dictionary<IntPtr, OutlookInspectorHandler>();
           _inspectorPersistentKey = new System.Collections.Generic.Dictionary<IntPtr, InspectorPersistentKey>();
           _inspectorPersistentKeyMapNextCleanupTime = DateTime.UtcNow + InspectorPersistentKeyMapCleanupSpan;
        }

        // this API remains to keep the DNU Sharepoint tests using it calling succesfully 
        public static OutlookApplication StartNewOutlookInstance()
        {
            // Creating the interop Application object yields a COM connection to Outlook; the flag
            // is set here through the initializer because its setter is private.
            var outlookApp =
                new OutlookApplication(new Microsoft.Office.Interop.Outlook.Application())
                {
                    LaunchedProgrammatically = true
                };
            return outlookApp;
        }

        /// <summary>
        /// Runs once, before the type is first used; catching here keeps a failure of the
        /// compatibility update from turning into a TypeInitializationException that would make
        /// every later use of this class fail.
        /// </summary>
        static OutlookApplication()
        {
            try
            {
                OptimizeForCompatibilityUpdater.ForOutlook().Update();
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        #region Overrides of OfficeApplication

        /// <summary>
        /// Returns Outlook's name and version together with the main-window class; after
        /// HandleError on a failed context check or COM call it returns null.
        /// </summary>
        public override OfficeAppInfo GetOfficeAppInfo()
        {
            try
            {
                CheckContext();

                return new OfficeAppInfo(OutlookApp.Name, OutlookApp.Version, MainWindowClassName);
            }
            catch (Exception e)
            {
                HandleError(e);
                return null;
            }
        }

        /// <summary>
        /// Only checks that the base object still casts to an Outlook Application; any exception
        /// thrown during that check counts as invalid.
        /// </summary>
        public override bool AppIsValid()
        {
            try
            {
                return OutlookApp != null;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The attribute keeps the debugger from stepping into this override, whose body only reads
        /// OutlookApp and discards the value.
        /// </summary>
        [DebuggerStepThrough]
        protected override void DummyOpCheckBusy()
        {
            var dummy = OutlookApp;
        }

        /// <summary>
        /// Always throws, and unlike the other members it does not go through HandleError, so the
        /// exception reaches the caller.
        /// </summary>
        public override void Save()
        {
            throw new NotSupportedException("This is Outlook.");
        }

        /// <summary>
        /// Fixed answers for Outlook: treated as a single-document interface and never reported as
        /// full screen.
        /// </summary>
        public override bool IsSingleDocumentInterface => true;

        public override bool DisplayFullScreen => false;

        /// <summary>
        /// Scans the top-level windows of the main Outlook class in order and returns the first one
        /// marked as an application window; HandleError and IntPtr.Zero follow when none qualifies.
        /// </summary>
        public override IntPtr Hwnd
        {
            get
            {
                try
                {
                    var desktopHandle = WinApi.GetDesktopWindow();
                    var lastWindowHandle = IntPtr.Zero;
                    IntPtr windowHandle;
                    do
                    {
                        // Passing lastWindowHandle as the child-after argument makes each pass
                        // continue from the previous candidate instead of restarting at the first
                        // window.
                        windowHandle = WinApi.FindWindowEx(desktopHandle, lastWindowHandle, MainWindowClassName, IntPtr.Zero);
                        if (windowHandle == IntPtr.Zero)
                        {
                            // Reaching the end of the class's windows throws; the catch below
                            // hands the exception to HandleError and the getter yields
                            // IntPtr.Zero.
                            throw new NotSupportedException(NoSupportWindowsMsg);
                        }
                        // A candidate without WS_EX_APPWINDOW becomes the new search start and is
                        // zeroed, which keeps the loop running; e.g. if the first match lacks the
                        // bit and the second has it, the second is returned.
                        if ((WinApi.GetWindowLongPtr(windowHandle, GwlExStyle).ToInt32() & WsExAppWindow) == 0)
                        {
                            lastWindowHandle = windowHandle;
                            windowHandle = IntPtr.Zero;
                        }
                    }
                    while (windowHandle == IntPtr.Zero);

                    return windowHandle;
                }
                catch (Exception e)
                {
                    HandleError(e);
                    return IntPtr.Zero;
                }
            }
        }

        #endregion

        /// <summary>
        /// The explorer comes straight from Outlook and is not released here, so releasing it is
        /// left to the caller; null after HandleError on failure.
        /// </summary>
        public Microsoft.Office.Interop.Outlook.Explorer ActiveExplorer()
        {
            try
            {
                CheckContext();

                return OutlookApp.ActiveExplorer();
            }
            catch (Exception e)
            {
                HandleError(e);
                return null;
            }
        }

        /// <summary>
        /// Like ActiveExplorer: the returned inspector is not released here, and null follows
        /// HandleError or the absence of an open inspector.
        /// </summary>
        public Microsoft.Office.Interop.Outlook.Inspector ActiveInspector()
        {
            try
            {
                CheckContext();

                return OutlookApp.ActiveInspector();
            }
            catch (Exception e)
            {
                HandleError(e);
                return null;
            }
        }

        /// <summary>
        /// Only an active inspector showing a mail item yields a result; an appointment or no
        /// inspector gives null, and the inspector is released in finally while the item taken from
        /// it is returned.
        /// </summary>
        public Microsoft.Office.Interop.Outlook._MailItem ActiveMailItem()
        {
            Microsoft.Office.Interop.Outlook.Inspector inspector = null;

            try
            {
                CheckContext();

                inspector = ActiveInspector();
                return inspector != null ? inspector.CurrentItem as Microsoft.Office.Interop.Outlook._MailItem : null;
            }
            catch (Exception e)
            {
                HandleError(e);
                return null;
            }
            finally
            {
                if (inspector != null)
                    ReleaseComObject(inspector);
            }
        }

        /// <summary>
        /// Creates a new unsaved mail item through Outlook; the caller owns the result, and null
        /// follows HandleError on failure.
        /// </summary>
        public Microsoft.Office.Interop.Outlook._MailItem CreateMailItem()
        {
            try
            {
                CheckContext();

                return OutlookApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem);
            }
            catch (Exception e)
            {
                HandleError(e);
                return null;
            }
        }

        /// <summary>
        /// Passes the type string straight to Outlook's GetNamespace; null after HandleError on
        /// failure.
        /// </summary>
        public Microsoft.Office.Interop.Outlook.NameSpace GetNamespace(string type)
        {
            try
            {
                CheckContext();

                return OutlookApp.GetNamespace(type);
            }
            catch (Exception e)
            {
                HandleError(e);
                return null;
            }
        }

        /// <summary>
        /// Compares two entry IDs, treating a "[F]" prefix as a folder marker: IDs with the prefix
        /// are compared only with each other, with the prefix removed, before Outlook's session
        /// comparison runs.
        /// </summary>
        public bool CompareEntryIDs(string entryID1, string entryID2)
        {
            try
            {
                CheckContext();

                // Same folder marker that FetchOomObject tests before using GetFolderFromID.
                const string EncodingId = "[F]";

                // First check for bogus values (would cause the COM API to throw an exception).
                if (entryID1.StartsWith(EncodingId))
                {
                    // Both are folder IDs, so the prefix is cut from each; e.g. "[F]00AB" and
                    // "[F]00AB" reach the session comparison as "00AB" and "00AB".
                    if (entryID2.StartsWith(EncodingId))
                    {
                        entryID1 = entryID1.Substring(EncodingId.Length);
                        entryID2 = entryID2.Substring(EncodingId.Length);
                    }
                    else
                    {
                        // A folder ID never matches a non-folder ID, so mismatched prefixes return
                        // false without a COM call.
                        return false;
                    }
                }
                else if (entryID2.StartsWith(EncodingId))
                {
                    return false;
                }

                // Outlook interface returns a hex representation of binary encoding for IDs.
                return OutlookApp.Session.CompareEntryIDs(entryID1, entryID2);
            }
            catch (Exception e)
            {
                // A null argument throws on StartsWith and also ends here with false.
                HandleError(e, "CompareEntryID exception: ");
                return false;
            }
        }

        /// <summary>
        /// Asks Outlook to quit, then releases this wrapper's reference and clears OfficeApp, after
        /// which OutlookApp is null and AppIsValid reports false.
        /// </summary>
        public void Quit()
        {
            try
            {
                CheckContext();

                // Quit is sent before the reference is released, because OutlookApp must still be
                // a live object to receive the call.
                OutlookApp.Quit();
                if (OutlookApp != null)
                    ReleaseComObject(OutlookApp);
                OfficeApp = null;
            }
            catch (Exception e)
            {
                HandleError(e);
            }
        }

        /// <summary>
        /// The three optional Add arguments are passed as Type.Missing so Outlook applies its
        /// defaults; the Attachments collection is released in finally either way, while the mail
        /// item stays with the caller.
        /// </summary>
        public bool AddAttachment(string filePath, Microsoft.Office.Interop.Outlook._MailItem mailItem)
        {
            Microsoft.Office.Interop.Outlook.Attachments attachments = null;

            try
            {
                CheckContext();

                attachments = mailItem.Attachments;
                attachments.Add(filePath, Type.Missing, Type.Missing, Type.Missing);
                return true;
            }
            catch (Exception e)
            {
                HandleError(e);
                return false;
            }
            finally
            {
                if (attachments != null)
                    ReleaseComObject(attachments);
            }
        }

        /// <summary>
        /// Finds the explorer whose OLE window equals the given handle or that handle's parent; the
        /// match is returned unreleased for the caller to release, and null means no match or a
        /// failure.
        /// </summary>
        public Microsoft.Office.Interop.Outlook.Explorer GetExplorerFromWindowHandle(IntPtr handle)
        {
            Microsoft.Office.Interop.Outlook.Explorers explorers = null;
            // The parent is read before the try block, so a caller may pass either the explorer's
            // OLE window or its parent window.
            var handleOfParentWindow = WinApi.GetParent(handle);

            try
            {
                CheckContext();

                explorers = OutlookApp.Explorers;
                foreach (Microsoft.Office.Interop.Outlook.Explorer explorer in explorers)
                {
                    var oleWindow = explorer as IOleWindow;
                    if (oleWindow == null)
                    {
                        OfficeLogger.Info("Couldn't cast as IOleWindow");
                        // An explorer that cannot be queried for its window is released and
                        // skipped.
                        ReleaseComObject(explorer);
                        continue;
                    }

                    IntPtr outParam;
                    oleWindow.GetWindow(out outParam);
                    // It might be the parent handle instead of the ole handle that gets passed in.
                    // As far as I can tell, Outlook will only respect the parent window if it is 
                    // visible --if it is not visible, you must provide the OLE window.
                    if (outParam == handle || outParam == handleOfParentWindow)
                    {
                        // Returning here skips the release below for this one explorer; the
                        // finally still releases the Explorers collection.
                        return explorer;
                    }
                    // Explorers that do not match are released as the loop moves on, so only a
                    // returned match stays referenced.
                    ReleaseComObject(explorer);
                }
            }
            catch (Exception e)
            {
                HandleError(e);
            }
            finally
            {
                if (explorers != null)
                    ReleaseComObject(explorers);
            }
            // Reached when no explorer matches or the enumeration failed.
            return null;
        }

        /// <summary>
        /// Unlike the explorer lookup, only the inspector's own OLE window is compared, not its
        /// parent; the match is returned unreleased for the caller.
        /// </summary>
        public Microsoft.Office.Interop.Outlook.Inspector GetInspectorFromWindowHandle(IntPtr handle)
        {
            Microsoft.Office.Interop.Outlook.Inspectors inspectors = null;

            try
            {
                CheckContext();

                inspectors = OutlookApp.Inspectors;
                foreach (Microsoft.Office.Interop.Outlook.Inspector inspector in inspectors)
                {
                    var oleWindow = inspector as IOleWindow;
                    if (oleWindow != null)
                    {
                        IntPtr outParam;
                        oleWindow.GetWindow(out outParam);
                        if (outParam == handle)
                        {
                            return inspector;
                        }
                    }
                    ReleaseComObject(inspector);
                }
            }
            catch (Exception e)
            {
                HandleError(e);
            }
            finally
            {
                if (inspectors != null)
                    ReleaseComObject(inspectors);
            }
            return null;
        }

        /// <summary>
        /// Resolves a key to a raw Outlook COM object, trying persistent IDs first and the pending
        /// tracker otherwise, and returns null when nothing can be found.
        /// </summary>
        private object FetchOomObject(OutlookObjKey key)
        {
            object @object = null;

            // Prefer the persistent details, if they are available.
            if (key.HasPersistentStorageDetails)
            {
                // Holds the master appointment in the occurrence path so finally can release it
                // after FetchOccurrence has used it.
                AppointmentItem appointmentItem = null;
                NameSpace session = null;

                try
                {
                    // The session is released in finally on every path through this branch.
                    session = OutlookApp.Session;

                    if (key.RefersToAnOccurrence)
                    {
                        // There is no way to get an explicit occurrence directly using EntryID, but interesting enough, there
                        // is a way to get the master. An oddity of Outlook's OOM is that although GetItemFromID only respects the
                        // EntryID, and ignores the StoreID, OWA-only items will throw because they'll wind up at the online store's 
                        // root folder.
                        appointmentItem = session.GetItemFromID(key.EntryID, key.StoreID);
                        if (appointmentItem != null)
                        {
                            // The specific occurrence is picked from the master by
                            // OccurrenceTimeStamp.
                            @object = OutlookAppointment.FetchOccurrence(appointmentItem, key.OccurrenceTimeStamp);
                        }
                    }
                    else if (key.EntryID.StartsWith(@"[F]"))
                    {
                        // Special case: folders.
                        var folderEntryId = key.EntryID.Substring(@"[F]".Length);
                        // Folder IDs carry the "[F]" prefix, which must be removed before
                        // GetFolderFromID.
                        @object = session.GetFolderFromID(folderEntryId, key.StoreID);
                    }
                    else
                    {
                        //
                        // Changes made to inspector items that were opened before the RT update announcement
                        // would not be sent when the item inspector window is closed.
                        // 
                        if (key?.WindowRef?.Type == OutlookHandleType.InspectorWindow && WinApi.IsWindow(key.WindowRef.Handle))
                        {
                            // While the inspector window named in the key still exists, its
                            // current item is preferred over looking the item up by ID.
                            var inspector = GetInspectorFromWindowHandle(key.WindowRef.Handle);
                            if (null != inspector)
                            {
                                @object = inspector.CurrentItem;
                                ReleaseComObject(inspector);
                            }
                        }

                        // must check a second time, because the previous block can fail to fetch something before it can succeed 
                        if (@object == null)
                        {
                            // Default case.
                            @object = session.GetItemFromID(key.EntryID);
                        }
                    }
                }
                catch (Exception e)
                {
                    // Any COM failure is logged and whatever object was obtained before it, often
                    // null, is returned.
                    OfficeLogger.Error(e);
                }
                finally
                {
                    if (appointmentItem != null)
                    {
                        ReleaseComObject(appointmentItem);
                    }

                    if (session != null)
                    {
                        ReleaseComObject(session);
                    }
                }

                // A key with persistent details never falls through to the pending-tracker path
                // below.
                return @object;
            }

            // No persistent stores yet? We must be dealing with a new item.
            // Connect using the pending tracking approach, if possible.

            var keyParts = key.PendingTracker.Split('|');
            // The tracker must have the form "<16 hex digits>|<yyyyMMddHHmmss>" built by
            // FetchCurrentObjKey; any other shape leaves the result null.
            if (keyParts.Length == 2)
            {
                // Winapi elements can understand C-style prefixes, but windows rendered in hex.
                var windowHandle = new IntPtr(long.Parse(keyParts[0], NumberStyles.HexNumber));

                DateTime timeStamp;
                DateTime.TryParseExact(keyParts[1], TimeStampFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out timeStamp);

                //
                // Fetch from an inspector handle.
                //
                var inspector = GetInspectorFromWindowHandle(windowHandle);

                // The inspector that created the pending tracker is still open, so its current
                // item is the object; the inspector itself is released at once.
                if (inspector != null)
                {
                    @object = inspector.CurrentItem;
                    ReleaseComObject(inspector);
                }
                else
                {
                    //
                    // Ok, we can't find it as an active inspector. This is ok so long as we are still caching persistent keys
                    // for inspector windows.
                    //
                    OutlookObjKey persistentKey = GetPersistentKeyFromInspector(windowHandle);
                    // The persistent-key map only receives keys that have persistent storage
                    // details, so this recursive call takes the first branch and goes no deeper.
                    if (persistentKey != null)
                    {
                        @object = FetchOomObject(persistentKey);
                    }
                }
            }
            // null when the tracker is malformed, no inspector matches, and no remembered
            // persistent key exists.
            return @object;
        }

        /// <summary>
        /// Builds a key for the item shown in an explorer (first selected item) or an inspector
        /// (current item): store and entry IDs when both are known, otherwise a pending tracker
        /// from the window handle and the current UTC time.
        /// </summary>
        public OutlookObjKey FetchCurrentObjKey(OutlookWindowRef windowRef)
        {
            // Guard conditions.
            if (OutlookApp == null || windowRef == null)
            {
                return null;
            }

            // Check to see if there is a lookup table. This solution is not 
            // complete, but many shims can inherit and operates fine as is, as
            // it is efficient when it can be used.
            OutlookObjKey objKey = FetchKeyFromInterfaceLookup(windowRef);
            // The base lookup returns null, so the COM path below runs unless a subclass overrides
            // FetchKeyFromInterfaceLookup.
            if (objKey != null)
            {
                return objKey;
            }

            object oomObject = null;
            object parentFetch = null;

            Selection selection = null;
            Microsoft.Office.Interop.Outlook.Explorer explorer = null;
            Microsoft.Office.Interop.Outlook.Inspector inspector = null;
            try
            {
                if (windowRef.Type == OutlookHandleType.ExplorerWindow)
                {
                    explorer = GetExplorerFromWindowHandle(windowRef.Handle);
                    if (null == explorer) return null;      // closed while being started???

                    selection = explorer.Selection;
                    // Only the first selected item counts; Selection.Item is 1-based, and an empty
                    // selection leaves oomObject null and the result null.
                    oomObject = selection.Count > 0 ? selection.Item(1) : null;
                }
                else if (windowRef.Type == OutlookHandleType.InspectorWindow)
                {
                    inspector = GetInspectorFromWindowHandle(windowRef.Handle);
                    if (null == inspector) return null;     // closed while being started???

                    // The item shown in the inspector; it is released in finally together with the
                    // inspector.
                    oomObject = inspector.CurrentItem;
                }

                if (oomObject != null)
                {
                    AppointmentItem cast_appointment = null;
                    MeetingItem cast_meeting = null;

                    // Meeting Requests and appointments are both extremely similar --they both derive from
                    // the same interface via inheritance. InvitationResponses are only super similar --they are cast
                    // as only MailItems by the interface, but are serialized as instances of AppointmentItem
                    // in EML, MSG, and OFT form. In order to obtain relevant details, Outlook must actively connect
                    // to the server to reserve an appointment. Creating an appointment as a side effect for a simple
                    // selection change event is generally undesirable, however. Therefore some simple logic is used
                    // to analyze cast candidates.
                    var mail = oomObject as MailItem;
                    // Casts are tried in order mail, appointment, then a meeting's associated
                    // appointment, so each item takes exactly one path.
                    if (null == mail)
                    {
                        cast_appointment = oomObject as AppointmentItem;
                        if (null == cast_appointment)
                        {
                            cast_meeting = oomObject as MeetingItem;
                            if (cast_meeting != null)
                            {
                                // Do not pass true to connect to the server on a failed lookup.
                                cast_appointment = cast_meeting.GetAssociatedAppointment(false);
                            }
                        }
                    }

                    // Any other item type, or a meeting with no local appointment, leaves objKey
                    // null.
                    if (mail != null || cast_appointment != null)
                    {
                        string entryId = null;
                        string folderEntryId = null;
                        string folderStoreId = null;

                        // Pass back the parameter to avoid any conversion difficulties.
                        if (cast_appointment != null)
                        {
                            // An appointment with a blank Organizer gets no EntryID, which sends
                            // it to the pending-tracker branch below.
                            if (!string.IsNullOrWhiteSpace(cast_appointment.Organizer))
                            {
                                entryId = cast_appointment.EntryID;
                            }
                        }
                        else
                        {
                            entryId = mail.EntryID;
                        }

                        // Kept in parentFetch so that finally releases whatever parent object is
                        // last held.
                        parentFetch = cast_appointment != null ? cast_appointment.Parent : mail.Parent;
                        if (null != parentFetch)
                        {
                            var folder = parentFetch as Microsoft.Office.Interop.Outlook.Folder;

                            //
                            // NOTE: If a view XML is defined it can cause appointments to be
                            // seen with the incorrect parent. Sigh.
                            // Clear parentFetch and try to obtain a better answer using the
                            // appointment.
                            //
                            if (cast_appointment != null && folder == null)
                            {
                                // When the reported parent is itself an appointment, one more step
                                // up is taken and the intermediate appointment is released.
                                var parentAppointment = parentFetch as AppointmentItem;
                                if (parentAppointment != null)
                                {
                                    parentFetch = parentAppointment.Parent;
                                    folder = parentFetch as Microsoft.Office.Interop.Outlook.Folder;
                                    ReleaseComObject(parentAppointment);
                                }
                            }

                            if (null != folder)
                            {
                                // Only the store ID of the parent folder goes into the key; the
                                // key's entry ID is the item's own.
                                folderStoreId = folder.StoreID;
                                /* this is not used any longer and may cause problems with subfolders. */
                                // ReSharper disable once UnusedVariable
                                folderEntryId = folder.EntryID;
                            }
                            else
                            {
                                // Without a folder parent, folderStoreId stays empty and the item
                                // gets a pending tracker.
                                OfficeLogger.Debug("Current selection rejected as parent is not a folder.");
                            }
                        }

                        // Both IDs are required for a persistent key; either one missing leads to
                        // the pending tracker.
                        if (!string.IsNullOrEmpty(folderStoreId) && !string.IsNullOrEmpty(entryId))
                        {
                            var cast2App = oomObject as AppointmentItem;
                            if (cast2App != null)
                            {
                                // Occurrences and exceptions share the master's entry ID, so the
                                // timestamp from FetchKeyTimeStamp is what tells them apart.
                                var state = cast2App.RecurrenceState;
                                if (state == OlRecurrenceState.olApptOccurrence ||
                                    state == OlRecurrenceState.olApptException)
                                {
                                    // Recurring exception or occurrence, always associate with timestamp.
                                    objKey = new OutlookObjKey(folderStoreId, entryId, OutlookAppointment.FetchKeyTimeStamp(cast2App), windowRef);
                                }
                            }

                            // Non-recurring appointments keep the window reference, which lets
                            // FetchOomObject read them from the open inspector; mail and meeting
                            // items get no window reference.
                            if (objKey == null && cast2App != null)
                            {
                                objKey = new OutlookObjKey(folderStoreId, entryId, windowRef);
                            }
                            else if (objKey == null)
                            {
                                objKey = new OutlookObjKey(folderStoreId, entryId, (OutlookWindowRef)null);
                            }
                        }
                        else
                        {
                            //
                            // No persitent path yet, but we may still be able to match based on the
                            // handle and timestamp, if one is supplied.
                            //
                            StringBuilder pendingTracker = new StringBuilder(windowRef.Handle.ToInt64().ToString("X16"));
                            // Tracker layout is the window handle as 16 uppercase hex digits, "|",
                            // then the UTC time in TimeStampFormat; e.g. handle 0x1A2B gives
                            // "0000000000001A2B|" followed by 14 digits.
                            pendingTracker.Append("|");

                            DateTime now = DateTime.UtcNow;
                            pendingTracker.Append(now.ToString(TimeStampFormat));

                            // This key carries only the tracker, so FetchOomObject resolves it
                            // through the inspector handle or the persistent-key map.
                            objKey = new OutlookObjKey(pendingTracker.ToString());
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Errors are logged and the key built so far, possibly null, is returned.
                OfficeLogger.Error(e);
            }
            finally
            {
                // Release the selection COM object.
                if (null != selection)
                {
                    // Every COM object obtained above is released here on success, failure and
                    // early return alike.
                    ReleaseComObject(selection);
                }

                // Release the explorer COM object.
                if (null != explorer)
                {
                    ReleaseComObject(explorer);
                }

                // Release the inspector COM object.
                if (null != inspector)
                {
                    ReleaseComObject(inspector);
                }

                // must be released last
                if (null != oomObject)
                {
                    ReleaseComObject(oomObject);
                }

                if (null != parentFetch)
                {
                    ReleaseComObject(parentFetch);
                }
            }
            // null when the window is gone, nothing is shown, or the item type is not supported.
            return objKey;
        }

        /// <summary>
        /// Returns a wrapper for a key, from the cache when a live entry exists, else by fetching
        /// the COM object and wrapping it by type; every returned wrapper has AddRef called on it.
        /// </summary>
        public OutlookObj FetchObject(OutlookObjKey key)
        {
            // Null or invalid keys return null without touching Outlook or the cache.
            if (key == null || !key.IsValid)
            {
                return null;
            }

            OutlookObj oomObject = null;
            try
            {
                // A cached entry whose ReferenceCount is zero or below is evicted inside
                // FetchCachedObject and treated as a miss.
                oomObject = FetchCachedObject(key);
                if (null == oomObject)
                {
                    object oomComObject = FetchOomObject(key);
                    if (oomComObject != null)
                    {
                        if (oomComObject is AppointmentItem)
                        {
                            // Each wrapper receives its own copy of the key, while the cache is
                            // indexed by the caller's key object.
                            oomObject = new OutlookAppointment(new OutlookObjKey(key), (AppointmentItem)oomComObject);
                        }

                        if (oomComObject is MailItem)
                        {
                            oomObject = new OutlookMail(new OutlookObjKey(key), (Microsoft.Office.Interop.Outlook.MailItem)oomComObject);
                        }

                        if (oomComObject is Microsoft.Office.Interop.Outlook.Folder)
                        {
                            oomObject = new OutlookFolder(new OutlookObjKey(key), (Microsoft.Office.Interop.Outlook.Folder)oomComObject);
                        }

                        // No wrapper type matched, so the raw COM object is released here because
                        // nothing else will hold it.
                        if (null == oomObject)
                        {
                         // couldn't determine Outlook Object type
                         // objects will be discarded in the cache, so do that now
                         ReleaseComObject(oomComObject);
                        }
                    }

                    if (oomObject != null)
                    {
                        // Add cannot collide with a stale entry because FetchCachedObject has
                        // already removed it, and a live entry would have been returned instead.
                        _itemCache.Add(key, oomObject);
                    }
                }

                if (oomObject != null)
                {
                    // Called for cached and new objects alike, so each successful FetchObject adds
                    // one reference.
                    oomObject.AddRef();
                }
            }
            catch (Exception e)
            {
                // Failures, including a malformed pending tracker, are logged; the method returns
                // whatever oomObject holds at that point.
                OfficeLogger.Error(e);
            }


            return oomObject;
        }

        /// <summary>
        /// Notification counts as on while SetNotify holds the matching collection; InspectorClose
        /// has the same value as InspectorEvents and gets the same answer.
        /// </summary>
        public bool IsNotifyEnabled(OutlookApplicationEvent applicationEvents)
        {
            var status = false;

            switch (applicationEvents)
            {
                case OutlookApplicationEvent.ExplorerEvents:
                    status = _appExplorers != null;
                    break;

                case OutlookApplicationEvent.InspectorEvents:
                    status = _appInspectors != null;
                    break;
            }

            return status;
        }

        /// <summary>
        /// Starts or stops following Outlook's explorers or inspectors: while on, each window gets a
        /// handler that raises this object's Explorer* or Inspector* events.
        /// </summary>
        public void SetNotify(OutlookApplicationEvent applicationEvents, bool enable)
        {
            switch (applicationEvents)
            {
                case OutlookApplicationEvent.ExplorerEvents:
                    // Enabling twice is ignored because the held collection doubles as the on
                    // flag.
                    if (enable && _appExplorers == null)
                    {
                        // The collection stays referenced in a field for as long as its
                        // NewExplorer subscription is active.
                        _appExplorers = OutlookApp.Explorers;
                        ((Microsoft.Office.Interop.Outlook.ExplorersEvents_Event)_appExplorers).NewExplorer += AppExplorers_OnNewExplorer;
                        // Windows already open when notification starts get handlers through the
                        // same path as new ones.
                        foreach (Microsoft.Office.Interop.Outlook.Explorer explorer in _appExplorers)
                            AppExplorers_OnNewExplorer(explorer);
                    }
                    else if (!enable && _appExplorers != null)
                    {
                        ((Microsoft.Office.Interop.Outlook.ExplorersEvents_Event)_appExplorers).NewExplorer -= AppExplorers_OnNewExplorer;
                        // The keys are copied because AppExplorers_Closed removes entries from the
                        // map during the loop.
                        foreach (var handle in new System.Collections.Generic.List<IntPtr>(_explorerHandlers.Keys))
                            AppExplorers_Closed(handle);
                        // Clearing the field is what IsNotifyEnabled sees as off.
                        _appExplorers = null;
                    }
                    break;

                case OutlookApplicationEvent.InspectorEvents:
                    if (enable && _appInspectors == null)
                    {
                        // Held in a field like the explorers collection, and its presence is the
                        // on flag for inspector events.
                        _appInspectors = OutlookApp.Inspectors;
                        ((Microsoft.Office.Interop.Outlook.InspectorsEvents_Event)_appInspectors).NewInspector += AppInspectors_OnNewInspector;
                        // Existing inspectors are registered as if just opened, which also
                        // captures their item keys.
                        foreach (Microsoft.Office.Interop.Outlook.Inspector inspector in _appInspectors)
                            AppInspectors_OnNewInspector(inspector);
                    }
                    else if (!enable && _appInspectors != null)
                    {
                        ((Microsoft.Office.Interop.Outlook.InspectorsEvents_Event)_appInspectors).NewInspector -= AppInspectors_OnNewInspector;
                        // Copied for the same reason as the explorer keys: AppInspectors_Closed
                        // removes entries while looping.
                        foreach (var handle in new System.Collections.Generic.List<IntPtr>(_inspectorHandlers.Keys))
                            AppInspectors_Closed(handle);
                        _appInspectors = null;
                    }
                    break;
            }
        }

        /// <summary>
        /// Public events are raised with this wrapper as sender; nothing happens when there are no
        /// subscribers.
        /// </summary>
        private void OnExplorerActivated(object sender, OutlookExplorerActivatedArgs args)
        {
            if (ExplorerActivated != null)
                ExplorerActivated(sender, args);
        }

        private void OnExplorerClosed(object sender, OutlookExplorerClosedArgs args)
        {
            if (ExplorerClosed != null)
                ExplorerClosed(sender, args);
        }

        private void OnExplorerSelectionChanged(object sender, OutlookExplorerSelectionChangedArgs args)
        {
            if (ExplorerSelectionChanged != null)
                ExplorerSelectionChanged(sender, args);
        }

        private void OnInspectorActivated(object sender, OutlookInspectorActivatedArgs args)
        {
            if (InspectorActivated != null)
                InspectorActivated(sender, args);
        }

        private void OnInspectorClosed(object sender, OutlookInspectorClosedArgs args)
        {
            if (InspectorClosed != null)
                InspectorClosed(sender, args);
        }

        /// <summary>
        /// Detaches every subscription from the handler and disposes it; the entry is removed in
        /// finally even when the lookup or disposal throws.
        /// </summary>
        private void AppExplorers_Closed(IntPtr handle)
        {
            try
            {
                // An unknown handle throws KeyNotFoundException, which is logged; the Remove in
                // finally is then a no-op.
                var explorer = _explorerHandlers[handle];

                explorer.SubjectActivated -= ExplorerHandler_SubjectActivated;
                explorer.SubjectClose -= ExplorerHandler_SubjectClose;
                explorer.SubjectSelectionChanged -= ExplorerHandler_SubjectSelectionChanged;
                explorer.Closed -= AppExplorers_Closed;
                explorer.Dispose();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            finally
            {
                _explorerHandlers.Remove(handle);
            }
        }

        /// <summary>
        /// Registers a handler for one explorer window, keyed by its OLE window handle.
        /// </summary>
        private void AppExplorers_OnNewExplorer(Microsoft.Office.Interop.Outlook.Explorer oomExplorer)
        {
            var handle = IntPtr.Zero;

            var oleWindow = oomExplorer as IOleWindow;

            // Explorers that give no window handle cannot be keyed and are ignored.
            if (oleWindow == null) return;
            oleWindow.GetWindow(out handle);
            if (handle == IntPtr.Zero) return;
            // A handle already tracked is ignored, so seeding in SetNotify and a later NewExplorer
            // for the same window still yield one handler.
            if (_explorerHandlers.ContainsKey(handle)) return;

            var handler = new OutlookExplorerHandler(handle, oomExplorer);
            handler.SubjectActivated += ExplorerHandler_SubjectActivated;
            handler.SubjectClose += ExplorerHandler_SubjectClose;
            handler.SubjectSelectionChanged += ExplorerHandler_SubjectSelectionChanged;
            handler.Closed += AppExplorers_Closed;

            _explorerHandlers.Add(handle, handler);

            // A window already enabled and visible at registration gets an immediate activation
            // event, since its real activation came before the handler existed.
            if (WinApi.IsWindowEnabled(handle) && WinApi.IsWindowVisible(handle))
            {
                ExplorerHandler_SubjectActivated(handler, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Handler events are turned into this class's events carrying only the window handle; a
        /// sender of any other type is ignored.
        /// </summary>
        private void ExplorerHandler_SubjectActivated(object sender, EventArgs args)
        {
            var eventSender = sender as OutlookExplorerHandler;
            if (eventSender == null) return;

            OnExplorerActivated(this, new OutlookExplorerActivatedArgs(eventSender.Handle));
        }

        private void ExplorerHandler_SubjectClose(object sender, EventArgs args)
        {
            var eventSender = sender as OutlookExplorerHandler;
            if (eventSender == null) return;

            OnExplorerClosed(this, new OutlookExplorerClosedArgs(eventSender.Handle));
        }

        private void ExplorerHandler_SubjectSelectionChanged(object sender, EventArgs args)
        {
            var eventSender = sender as OutlookExplorerHandler;
            if (eventSender == null) return;

            OnExplorerSelectionChanged(this, new OutlookExplorerSelectionChangedArgs(eventSender.Handle));
        }

        /// <summary>
        /// Mirror of AppExplorers_Closed for inspector handlers.
        /// </summary>
        private void AppInspectors_Closed(IntPtr handle)
        {
            try
            {
                var inspector = _inspectorHandlers[handle];

                inspector.SubjectActivated -= InspectorHandler_SubjectActivated;
                inspector.SubjectClose -= InspectorHandler_SubjectClose;
                inspector.Closed -= AppInspectors_Closed;
                inspector.Dispose();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            finally
            {
                _inspectorHandlers.Remove(handle);
            }
        }

        /// <summary>
        /// Registers an inspector handler like the explorer path, but also records the key of the
        /// item the inspector shows when it opens.
        /// </summary>
        private void AppInspectors_OnNewInspector(Microsoft.Office.Interop.Outlook.Inspector oomInspector)
        {
            var handle = IntPtr.Zero;

            var oleWindow = oomInspector as IOleWindow;

            if (oleWindow == null) return;
            oleWindow.GetWindow(out handle);
            if (handle == IntPtr.Zero) return;
            if (_inspectorHandlers.ContainsKey(handle)) return;

            // For an item without store and entry IDs this is a pending tracker, which
            // InspectorHandler_SubjectClose later tries to upgrade.
            OutlookObjKey windowObjKey = FetchCurrentObjKey(new OutlookWindowRef(OutlookHandleType.InspectorWindow, handle));
            var handler = new OutlookInspectorHandler(handle, oomInspector, windowObjKey);
            handler.SubjectActivated += InspectorHandler_SubjectActivated;
            handler.SubjectClose += InspectorHandler_SubjectClose;
            handler.Closed += AppInspectors_Closed;

            _inspectorHandlers.Add(handle, handler);

            // Same immediate activation rule as explorers.
            if (WinApi.IsWindowEnabled(handle) && WinApi.IsWindowVisible(handle))
            {
                InspectorHandler_SubjectActivated(handler, EventArgs.Empty);
            }
        }

        private void InspectorHandler_SubjectActivated(object sender, EventArgs args)
        {
            var eventSender = sender as OutlookInspectorHandler;
            if (eventSender == null) return;

            OnInspectorActivated(this, new OutlookInspectorActivatedArgs(eventSender.Handle));
        }

        /// <summary>
        /// On inspector close, tries to link a still-pending key to persistent IDs before
        /// announcing the close.
        /// </summary>
        private void InspectorHandler_SubjectClose(object sender, EventArgs args)
        {
            var eventSender = sender as OutlookInspectorHandler;
            if (eventSender == null) return;

            // Make an attempt for persistent IDs if the pending ID is not yet resolved.
            if (!string.IsNullOrEmpty(eventSender.ObjKey?.PendingTracker) && !eventSender.ObjKey.HasPersistentStorageDetails)
            {
                // Reading the key again at close time can find store and entry IDs if the item has
                // been given them while open.
                var windowObjKey = FetchCurrentObjKey(new OutlookWindowRef(OutlookHandleType.InspectorWindow, eventSender.Handle));
                if (windowObjKey != null && windowObjKey.HasPersistentStorageDetails)
                {
                    // Stored under the inspector handle so FetchOomObject can still resolve the
                    // pending tracker after this window is gone.
                    AddInspectorPersistentKey(new InspectorPersistentKey(eventSender.Handle, windowObjKey));
                }
            }

            // Raised after the persistent key is recorded, so subscribers reacting to the close
            // can already resolve the item.
            OnInspectorClosed(this, new OutlookInspectorClosedArgs(eventSender.Handle));
        }

        /// <summary>
        /// Reads pairs of hex digits as bytes and decodes them as UTF-8 into a char array of one
        /// char per byte.
        /// </summary>
        public static string ExtractHexDigString(string hex)
        {
            System.Text.Decoder decoder = Encoding.UTF8.GetDecoder();

            // 2 hex chars to 1 byte, i.e. Length/2
            var numOfBytes = hex.Length / 2;
            // Inputs of zero or one character return null; with odd lengths the last digit is
            // dropped, e.g. a five-digit input yields two bytes.
            if (numOfBytes < 1)
            {
                return null;
            }

            byte[] bytes = new byte[numOfBytes];
            char[] chars = new char[numOfBytes];

            for (int i = 0; i < numOfBytes; i++)
            {
                // A non-hex pair makes byte.Parse throw out of this method.
                bytes[i] = byte.Parse(hex.Substring(i * 2, 2), NumberStyles.HexNumber);
            }

            decoder.GetChars(bytes, 0, bytes.Length, chars, 0);

            return new string(chars);
        }

        /// <summary>
        /// Returns a live cached wrapper or null; an entry with ReferenceCount zero or below is
        /// removed on the spot.
        /// </summary>
        protected OutlookObj FetchCachedObject(OutlookObjKey key)
        {
            OutlookObj oomObject = null;

            if (_itemCache.ContainsKey(key))
            {
                oomObject = _itemCache[key];
                // Eviction happens at lookup time as well as in CleanupCache, so a dead entry is
                // never handed out.
                if (oomObject.ReferenceCount <= 0)
                {
                    _itemCache.Remove(key);
                    oomObject = null;
                }
            }
            return oomObject;
        }

        //
        // For the moment, this is only provided for compatibility purposes. It should never be used.
        // In the future there is a planned opt-in interface to OutlookApplication that will provide
        // support for expressing this capability. Because it can't be used safely, that interface
        // still doesn't exist. For now there is this stub.
        //
        protected virtual OutlookObjKey FetchKeyFromInterfaceLookup(OutlookWindowRef windowRef)
        {
            // A null result sends FetchCurrentObjKey on to its COM lookup.
            return null;
        }

        // This should be called with a minimum of once per <suitably large number of minutes> 
        public void CleanupCache()
        {
            // copy out refs to a list since the cache itself will be enumerating and offending the C# compiler
            foreach (OutlookObjKey key in new System.Collections.Generic.List<OutlookObjKey>(_itemCache.Keys))
            {
                // Same eviction rule as FetchCachedObject; wrappers that still have references
                // stay cached.
                if (_itemCache[key].ReferenceCount <= 0)
                { // this will free to cache object's ID
                    _itemCache.Remove(key);
                }
            }
        }

        /// <summary>
        /// Sweeps expired entries from the persistent-key map, but at most once per
        /// InspectorPersistentKeyMapCleanupSpan and only when the map has entries.
        /// </summary>
        private void DoInspectorPersistentKeyMapCleanup()
        {
            if (_inspectorPersistentKey.Count == 0)
                return;

            DateTime currentTime = DateTime.UtcNow;
            // The sweep only runs from AddInspectorPersistentKey and
            // GetPersistentKeyFromInspector, so an idle map is not swept until one of them is
            // called.
            if (currentTime < _inspectorPersistentKeyMapNextCleanupTime)
                return;

            try
            {
                foreach (var entry in _inspectorPersistentKey.ToList())
                {
                    // An entry lives its LifeSpan after creation or last lookup; e.g. with a
                    // five-minute span and sweeps at least eight minutes apart, an unused entry
                    // can remain for up to about thirteen minutes.
                    if (entry.Value.ExpirationTime < currentTime)
                    {
                        _inspectorPersistentKey.Remove(entry.Key);
                    }
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            // The next sweep time is moved forward even when the sweep threw.
            _inspectorPersistentKeyMapNextCleanupTime = currentTime + InspectorPersistentKeyMapCleanupSpan;
        }

        /// <summary>
        /// Remembers a persistent key under its inspector handle, then gives the sweep a chance to
        /// run.
        /// </summary>
        private void AddInspectorPersistentKey(InspectorPersistentKey inspectorPersistentKey)
        {
            try
            {
                // Dictionary.Add throws for a handle already present; this is logged and the
                // earlier entry is kept.
                _inspectorPersistentKey.Add(inspectorPersistentKey.InspectorHandle, inspectorPersistentKey);
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
            DoInspectorPersistentKeyMapCleanup();
        }

        /// <summary>
        /// Returns the remembered persistent key for an inspector handle and renews its expiry, or
        /// null when none is stored.
        /// </summary>
        private OutlookObjKey GetPersistentKeyFromInspector(IntPtr inspectorHandle)
        {
            if (_inspectorPersistentKey.Count == 0 || !_inspectorPersistentKey.ContainsKey(inspectorHandle))
            {
                return null;
            }

            // Reading an entry extends its life by a full LifeSpan from now.
            var inspectorPersistentKey = _inspectorPersistentKey[inspectorHandle];

            // Auto-refresh a key if it gets used
            inspectorPersistentKey.ExpirationTime = DateTime.UtcNow + InspectorPersistentKey.LifeSpan;

            // The sweep runs after the renewal, so the entry being returned cannot be removed by
            // it.
            DoInspectorPersistentKeyMapCleanup();

            return inspectorPersistentKey.PersistentKey;
        }

        // Splits a folder path of the form \\root\sub\sub into its parts.
        public static string[] ParseFolderPath(string path)
        {
            // Requires a leading double backslash; e.g. "\\Mailbox\Inbox\Sub" yields "Mailbox",
            // "Inbox" and "Sub", while a path without the prefix or null yields null.
            if (path == null || !path.StartsWith(@"\\"))
            {
                return null;
            }

            string[] pathParts = null;
            try
            {
                // A trailing backslash leaves an empty last element, which later lookups will not
                // match.
                pathParts = path.Substring(2).Split('\\');
            }
            catch (Exception e)
            {
                OfficeLogger.Info("Unable to parse path: " + e);
            }
            return pathParts;
        }

        // Given a folder path, return the OutlookObjKey of the folder, if found
        public OutlookObjKey GetFolder(string path)
        {
            // Walks a parsed folder path from a top-level session folder down to the last part and
            // returns that folder's key, or null when a step fails.
            var pathParts = ParseFolderPath(path);
            // At least a top-level name and one subfolder are needed; "\\Mailbox" alone gives one
            // part and returns null.
            if (pathParts == null || pathParts.Length < 2)
            {
                return null;
            }

            MAPIFolder parentFolder = null;
            MAPIFolder childFolder = null;
            OutlookObjKey folderKey = null;

            try
            {
                int index = 0;
                // The first part names one of the session's top-level folders.
                parentFolder = OutlookApp.Session.Folders[pathParts[index++]];
                if (parentFolder != null)
                {
                    do
                    {
                        // Each step looks up the next name among the current folder's children.
                        childFolder = parentFolder.Folders[pathParts[index++]];
                        if (childFolder == null)
                        {
                            break;
                        }
                        // The parent is released before stepping down, so only the current level
                        // stays referenced.
                        ReleaseComObject(parentFolder);
                        parentFolder = childFolder;
                    }
                    while (index < pathParts.Length);
                }

                if (childFolder != null)
                {
                    // A key is built only when the final step found a folder; a failed step leaves
                    // folderKey null.
                    folderKey = OutlookModelTypeFactory.MakeFolderKey(childFolder);
                }
            }
            catch (Exception e)
            {
                // Exceptions from a missing name or a COM call are logged at info level and give
                // null.
                OfficeLogger.Info("Unable to parse path: " + e);
            }
            finally
            {
                if (childFolder != null)
                    ReleaseComObject(childFolder);
                if (parentFolder != null)
                    ReleaseComObject(parentFolder);
            }
            return folderKey;
        }

        //
        // Fetches folders.
        //
        // to avoid multiple interop calls, all [sub]folders are unsorted as they are enumerated
        // sorting should be performed by the client as required
        //
        public System.Collections.Generic.IList<OutlookObjKey> EnumerateAvailableFolders(IFolderFilter filter = null)
        {
            // The list is returned even after an exception, holding whatever had been added until
            // then.
            System.Collections.Generic.IList<OutlookObjKey> folders = new System.Collections.Generic.List<OutlookObjKey>();
            NameSpace namespaceRoot = null;
            Folders folderList = null;

            try
            {
                CheckContext();

                namespaceRoot = OutlookApp.Session;
                folderList = namespaceRoot.Folders;

                // Enumerate over available user folders.
                foreach (Microsoft.Office.Interop.Outlook.Folder folder in folderList)
                {
                    // Each top-level folder is expanded by OutlookModelTypeFactory with the same
                    // optional filter, in enumeration order.
                    foreach (OutlookObjKey key in OutlookModelTypeFactory.EnumerateInFolder(folder, filter))
                    {
                        folders.Add(key);
                    }
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
            finally
            {
                if (folderList != null)
                    ReleaseComObject(folderList);
                if (namespaceRoot != null)
                    ReleaseComObject(namespaceRoot);
            }
            return folders;
        }

        /// <summary>
        /// Callback for IterateOverCalendarsInNavigationPane: returning false stops the whole walk,
        /// returning true moves on to the next folder.
        /// </summary>
        private delegate bool NavPaneSelectFunc(NavigationGroup oomNavigationGroup, NavigationFolder oomNavigationFolder);

        /// <summary>
        /// Returns null when the navigation folder's Folder cannot be read, logging the failure
        /// instead of throwing.
        /// </summary>
        [DebuggerStepThrough]
        private static MAPIFolder GetFolder(NavigationFolder oomNavigationFolder)
        {
            MAPIFolder folder = null;
            try
            {
                // 'Try', since some default calendars cannot be accessed. Eg., Room Finder.
                folder = oomNavigationFolder.Folder;
            }
            catch (Exception e)
            {
                OfficeLogger.Info($"Unable to access {oomNavigationFolder.DisplayName}: {e}");
            }
            return folder;
        }

        //
        // This method and the corresponding find method share a significant amount of logic, but they differ in
        // important details that cannot be normalized. The top problem is that the search does short-circuit logic
        // and extra cleanup --including with a return value that tells the search to halt. 
        // 
        // It is an anonymous delegate that returns false to break the iteration.
        //
        private void IterateOverCalendarsInNavigationPane(IntPtr windowHandle, NavPaneSelectFunc navPaneSelectFunc)
        {
            // Visits every folder of every group in the calendar module of the explorer's
            // navigation pane and releases all COM objects it obtained, including on early stop
            // and failure.
            Microsoft.Office.Interop.Outlook.Explorer explorer = null;
            NavigationPane navPane = null;
            NavigationModules navModules = null;
            CalendarModule calendarModule = null;
            NavigationGroups navigationGroups = null;
            NavigationFolders navigationFolders = null;

            try
            {
                CheckContext();

                // A null explorer makes the next line throw; that exception is logged below and no
                // callbacks are made.
                explorer = GetExplorerFromWindowHandle(windowHandle);

                navPane = explorer.NavigationPane;
                navModules = navPane.Modules;
                calendarModule = navModules.GetNavigationModule(OlNavigationModuleType.olModuleCalendar) as CalendarModule;

                // When the calendar module cannot be obtained or cast, nothing is visited.
                if (calendarModule != null)
                {
                    navigationGroups = calendarModule.NavigationGroups;
                    foreach (Microsoft.Office.Interop.Outlook.NavigationGroup navigationGroup in navigationGroups)
                    {
                        navigationFolders = navigationGroup.NavigationFolders;
                        foreach (NavigationFolder navigationFolder in navigationFolders)
                        {
                            // Returning from inside both loops still runs finally, which releases
                            // the current group's folders and the groups collection.
                            if (!navPaneSelectFunc(navigationGroup, navigationFolder))
                            {
                                return;
                            }
                        }

                        // cleanup
                        ReleaseComObject(navigationFolders);
                        // Set to null after release so finally does not release the same
                        // collection a second time.
                        navigationFolders = null;
                    }

                    // cleanup
                    ReleaseComObject(navigationGroups);
                    // Same reason as clearing navigationFolders above.
                    navigationGroups = null;
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
            finally
            {
                if (null != navigationFolders)
                    ReleaseComObject(navigationFolders);

                if (null != navigationGroups)
                    ReleaseComObject(navigationGroups);

                if (calendarModule != null)
                    ReleaseComObject(calendarModule);

                if (navModules != null)
                    ReleaseComObject(navModules);

                if (navPane != null)
                    ReleaseComObject(navPane);

                if (explorer != null)
                    ReleaseComObject(explorer);
            }
        }

        /// <summary>
        /// Looks up the explorer for the handle and has the folder wrapper show itself there;
        /// errors, including a missing explorer, are only logged.
        /// </summary>
        public void ShowFolder(IntPtr windowHandle, OutlookFolder folder)
        {
            Microsoft.Office.Interop.Outlook.Explorer explorer = null;

            try
            {
                CheckContext();

                explorer = GetExplorerFromWindowHandle(windowHandle);
                folder.Show(explorer);
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
            finally
            {
                if (explorer != null)
                    ReleaseComObject(explorer);
            }
        }

        /// <summary>
        /// Creates a subfolder of the default calendar; returns null on success and the exception
        /// message on failure, including when the name is already taken.
        /// </summary>
        public string CreateCalendar(string calendarName)
        {
            string result = null;
            NameSpace @namespace = null;
            MAPIFolder folder = null;
            try
            {
                @namespace = OutlookApp.Session;
                folder = @namespace.GetDefaultFolder(OlDefaultFolders.olFolderCalendar);

                // The check covers the default calendar itself and every folder beneath it, not
                // only its direct children.
                if (IsFolderNameTaken(calendarName, folder))
                {
                    throw new ArgumentException("Calendar name '" + calendarName + "' already exists.");
                }

                folder.Folders.Add(calendarName);
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
                // The message of any exception becomes the return value, so callers must treat a
                // non-null result as an error.
                result = e.Message;
            }
            finally
            {
                if (folder != null)
                    ReleaseComObject(folder);

                if (@namespace != null)
                    ReleaseComObject(@namespace);
            }

            return result;
        }

        /// <summary>
        /// Depth-first search of the folder and all its descendants for a name equal to the given
        /// one after lower-casing both; returns on the first match.
        /// </summary>
        public bool IsFolderNameTaken(string folderName, MAPIFolder oomFolder)
        {
            if (string.CompareOrdinal(folderName.ToLower(), oomFolder.Name.ToLower()) == 0)
            {
                return true;
            }

            foreach (MAPIFolder folder in oomFolder.Folders)
            {
                if (IsFolderNameTaken(folderName, folder))
                {
                    return true;
                }
            }

            return false;
        }

        // Given a navigation pane path, return the OutlookObjKey, if found
        public OutlookObjKey GetCalendarFromNavigationPath(IntPtr windowHandle, string[] calendarNavPath)
        {
            // The path is checked before any COM work and throws on a wrong shape instead of
            // returning null.
            if (calendarNavPath == null || calendarNavPath.Length != 4)
            {
                throw new ArgumentException("Navigation path must have four elements");
            }

            // Elements are group name, folder display name, group position and folder position,
            // the same order EnumerateCalendarsInNavigationPane produces.
            string searchGroupName = calendarNavPath[0];
            string searchFolderName = calendarNavPath[1];
            string searchGroupPosition = calendarNavPath[2];
            string searchFolderPosition = calendarNavPath[3];
            OutlookObjKey folderKey = null;

            this.IterateOverCalendarsInNavigationPane(windowHandle, (NavigationGroup oomNavigationGroup, NavigationFolder oomNavigationFolder) =>
                {
                    // All four parts must match; int.Parse throws on non-numeric positions, which
                    // the iterator logs, ending the search with null.
                    if (string.CompareOrdinal(searchGroupName, oomNavigationGroup.Name) == 0 &&
                        string.CompareOrdinal(searchFolderName, oomNavigationFolder.DisplayName) == 0 &&
                        int.Parse(searchGroupPosition) == oomNavigationGroup.Position &&
                        int.Parse(searchFolderPosition) == oomNavigationFolder.Position)
                    {
                        // Failing to reach the folder stops the search with folderKey still null.
                        MAPIFolder folder = GetFolder(oomNavigationFolder);
                        if (folder == null)
                        {
                            // dereferencing failed, stop the search
                            return false;
                        }

                        OutlookFolderPermissions permissions = OutlookModelTypeFactory.GetFolderRights(folder);
                        // A key is returned only when the folder's rights are enough to sync;
                        // otherwise the match still ends the search with null.
                        if (permissions != null && permissions.AreEnoughToSync)
                        {
                            folderKey = OutlookModelTypeFactory.MakeFolderKey(folder);
                        }

                        ReleaseComObject(folder);
                        // The search stops at the first match, whatever its permissions were.
                        return false;
                    }
                    return true;
                }
            );
            return folderKey;
        }

        // Determines if FolderSyncOnLoad permission is missing from a given navigation pane path
        public bool IsPermissionMissingFromNavigationPath(IntPtr windowHandle, string[] calendarNavPath)
        {
            // Same path shape and matching as GetCalendarFromNavigationPath, but reports missing
            // rights instead of returning a key.
            if (calendarNavPath == null || calendarNavPath.Length != 4)
            {
                throw new ArgumentException("Navigation path must have four elements");
            }

            string searchGroupName = calendarNavPath[0];
            string searchFolderName = calendarNavPath[1];
            string searchGroupPosition = calendarNavPath[2];
            string searchFolderPosition = calendarNavPath[3];
            // Stays false when no calendar matches the path, so an absent calendar is not reported
            // as missing permission.
            bool isPermissionMissing = false;
            this.IterateOverCalendarsInNavigationPane(windowHandle, (NavigationGroup oomNavigationGroup, NavigationFolder oomNavigationFolder) =>
                    {
                        if (string.CompareOrdinal(searchGroupName, oomNavigationGroup.Name) == 0 &&
                            string.CompareOrdinal(searchFolderName, oomNavigationFolder.DisplayName) == 0 &&
                            int.Parse(searchGroupPosition) == oomNavigationGroup.Position &&
                            int.Parse(searchFolderPosition) == oomNavigationFolder.Position)
                        {
                            MAPIFolder folder = GetFolder(oomNavigationFolder);
                            if (folder == null)
                            {
                                // A folder that cannot be reached counts as missing permission.
                                isPermissionMissing = true;
                                return false;
                            }

                            OutlookFolderPermissions permissions = OutlookModelTypeFactory.GetFolderRights(folder);
                            // A null permission object is treated as insufficient.
                            if (permissions == null || !permissions.AreEnoughToSync)
                            {
                                isPermissionMissing = true;
                            }

                            ReleaseComObject(folder);
                            return false;
                        }
                        return true;
                    }
            );

            return isPermissionMissing;
        }

        // This method is used to determine connected calendars. An array of navigation strings becomes a unique
        // identifier upon which all calendar predicates can be executed.
        public System.Collections.Generic.IList<string[]> EnumerateCalendarsInNavigationPane(IntPtr windowHandle)
        {
            // Collects a four-part path for each calendar in the pane, in pane order; the list may
            // be partial if the walk fails.
            System.Collections.Generic.IList<string[]> calendarNavPaths = new System.Collections.Generic.List<string[]>();
            IterateOverCalendarsInNavigationPane(windowHandle, (oomNavigationGroup, oomNavigationFolder) =>
                {
                    // Positions are stored as strings, which the path-matching methods parse back
                    // with int.Parse.
                    calendarNavPaths.Add(new[]
                    {
                        oomNavigationGroup.Name,
                        oomNavigationFolder.DisplayName,
                        oomNavigationGroup.Position.ToString(),
                        oomNavigationFolder.Position.ToString()
                    });
                    return true;
                }
            );

            return calendarNavPaths;
        }

        // This method is used to determine what calendars are in view. It functions identically to
        // EnumerateCalendarsInNavigationPane with the sole exception of the method used to determine what
        // belongs in the returned collection.
        public System.Collections.Generic.IList<string[]> EnumerateCalendarsInView(System.IntPtr windowHandle)
        {
            // Same walk and path format as EnumerateCalendarsInNavigationPane, keeping only
            // folders currently selected in the pane.
            System.Collections.Generic.IList<string[]> calendarNavPaths = new System.Collections.Generic.List<string[]>();
            IterateOverCalendarsInNavigationPane(windowHandle, (oomNavigationGroup, oomNavigationFolder) =>
                {
                    // IsSelected filters the paths down to the calendars being shown.
                    if (oomNavigationFolder.IsSelected)
                    {
                        calendarNavPaths.Add(new[]
                        {
                            oomNavigationGroup.Name,
                            oomNavigationFolder.DisplayName,
                            oomNavigationGroup.Position.ToString(),
                            oomNavigationFolder.Position.ToString()
                        });
                    }
                    return true;
                }
            );

            return calendarNavPaths;
        }

        /// <summary>
        /// Gets an OutlookApplication wrapper.
        /// </summary>
        public static OutlookApplication GetActiveApplication()
        {
            // Attaching is tried only when a process named outlook runs in the current session, so
            // no COM lookup happens otherwise.
            if (ProcessHelper.ProcessExistsInCurrentSession(@"outlook"))
            {
                try
                {
                    // GetActiveObject looks up a running instance of "Outlook.Application" rather
                    // than starting one; a failure is logged and null is returned.
                    var app = System.Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application") as Microsoft.Office.Interop.Outlook.Application;
                    return app != null ? new OutlookApplication(app) : null;
                }
                catch (Exception e)
                {
                    OfficeLogger.Error(@"Failed to get Outlook running process", e);
                }   // most likely to suffer from accessing it too early or too late while it is shutting down
            }

            return null;
        }

        /// <summary>
        /// One entry of the persistent-key map: an inspector handle, the persistent key found at
        /// close time, and when the entry expires.
        /// </summary>
        internal class InspectorPersistentKey
        {
            public IntPtr InspectorHandle { get; private set; }

            public OutlookObjKey PersistentKey { get; private set; }

            /// <summary>
            /// Set at construction and pushed forward by GetPersistentKeyFromInspector on each
            /// lookup.
            /// </summary>
            public DateTime ExpirationTime { get; set; }

            /// <summary>
            /// The lifetime of a captured persistent key. It is renewed on each lookup and swept by
            /// DoInspectorPersistentKeyMapCleanup.
            /// </summary>
            public static readonly TimeSpan LifeSpan = new TimeSpan(0 /* hour */, 5 /* minutes */, 0 /* seconds */);   // 5 minutes

            /// <summary>
            /// A new entry expires one LifeSpan after creation unless it is looked up again.
            /// </summary>
            public InspectorPersistentKey(IntPtr inspectorHandle, OutlookObjKey persistentKey)
            {
                InspectorHandle = inspectorHandle;
                PersistentKey = persistentKey;
                ExpirationTime = DateTime.UtcNow + LifeSpan;
            }
        }

        /// <summary>
        /// Explorer handlers keyed by OLE window handle; entries are added by
        /// AppExplorers_OnNewExplorer and removed by AppExplorers_Closed.
        /// </summary>
        private readonly System.Collections.Generic.IDictionary<IntPtr, OutlookExplorerHandler> _explorerHandlers;
        /// <summary>
        /// Inspector handlers keyed by OLE window handle, kept in step by
        /// AppInspectors_OnNewInspector and AppInspectors_Closed.
        /// </summary>
        private readonly System.Collections.Generic.IDictionary<IntPtr, OutlookInspectorHandler> _inspectorHandlers;
        /// <summary>
        /// Wrapper cache for FetchObject; an entry whose ReferenceCount falls to zero or below is
        /// removed at the next lookup or CleanupCache.
        /// </summary>
        private readonly System.Collections.Generic.IDictionary<OutlookObjKey, OutlookObj> _itemCache;

        /// <summary>
        /// Non-null exactly while explorer notification is on; it holds the collection whose
        /// NewExplorer event is subscribed.
        /// </summary>
        private Microsoft.Office.Interop.Outlook.Explorers _appExplorers;
        /// <summary>
        /// Non-null exactly while inspector notification is on; it holds the collection whose
        /// NewInspector event is subscribed.
        /// </summary>
        private Microsoft.Office.Interop.Outlook.Inspectors _appInspectors;

        /// <summary>
        /// Maps a closed inspector's handle to the persistent key found when it closed, so pending
        /// trackers naming that handle can still be resolved.
        /// </summary>
        private readonly System.Collections.Generic.IDictionary<IntPtr, InspectorPersistentKey> _inspectorPersistentKey;
        /// <summary>
        /// Earliest time DoInspectorPersistentKeyMapCleanup may sweep again.
        /// </summary>
        private DateTime _inspectorPersistentKeyMapNextCleanupTime;
        /// <summary>
        /// Minimum gap between sweeps of the persistent-key map.
        /// </summary>
        private static readonly TimeSpan InspectorPersistentKeyMapCleanupSpan = new TimeSpan(0 /* hour */, 8 /* minutes */, 0 /* seconds */);    // 8 minutes
    }
}
