#define TRACE
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Threading;
using BelreVo.Chronos.Services.Research;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Outlook;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Outlook;
using Newtonsoft.Json;
using Convert = System.Convert;

namespace BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions
{
    public class MeetingJavaScriptExtension : HtmlReportJavaScriptExtension, ISioClient
    {
        /// <summary>
        /// The names under which the functions and promises are exposed to the page. Renaming them
        /// breaks every page script that calls them.
        /// </summary>
        private const string JavaScriptNameSpace = "FDS.Sidebar.Outlook";
        private const string JavaScriptPromiseNameSpace = "FDS.promise.Sidebar.Outlook";
        private const string Version = "Meeting-5";
        private ISidebarInOutlookLink _link;
        private string _activeStateName;
        private readonly Dictionary<string, OutlookHtmlCache> _cache;

        public event EventHandler<EventArgs> ActiveStateNameUpdated;
        public event EventHandler<OnPageLoadEndedArgs> OnPageLoadEnded;

        /// <summary>
        /// Removes a cached HTML export and its temporary files. It returns false for an unknown
        /// id. The entry is removed from the cache whether or not the file deletions succeed, so a
        /// second call for the same id returns false. The result is true only when the file
        /// deletion succeeded and any folder deletion also succeeded.
        /// </summary>
        private bool DeleteHtmlTempCache(string cacheID)
        {
            if (!_cache.ContainsKey(cacheID)) return false;

            var deleted = false;

            if (_cache[cacheID].FilePath != null)
                deleted = Exporting.DeleteTempFile(_cache[cacheID].FilePath);

            // "&& deleted" comes after the folder call so the folder is always deleted even when
            // the file deletion failed.
            if (_cache[cacheID].FolderPath != null)
                deleted = Exporting.DeleteTempFolder(_cache[cacheID].FolderPath) && deleted;

            _cache.Remove(cacheID);

            return deleted;
        }

        #region Implementation of CefJavaScriptExtension

        public override string Namespace => JavaScriptNameSpace;

        public override string PromiseNamespace => JavaScriptPromiseNameSpace;

        /// <summary>
        /// The setter fires ActiveStateNameUpdated only when the name actually changes. Two nulls
        /// count as equal, and the comparison is ordinal, so "Main" and "main" are different
        /// states.
        /// </summary>
        public override string CurrentStateName
        {
            set
            {
                if (value == null && _activeStateName == null) return;

                if (value != null && _activeStateName != null &&
                    string.CompareOrdinal(value, _activeStateName) == 0) return;

                _activeStateName = value;

                if (ActiveStateNameUpdated != null)
                    ActiveStateNameUpdated(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Page-load notifications are dropped until the page has set a state name at least once.
        /// </summary>
        public override void PageLoadEnded(int status)
        {
            if (_activeStateName == null) return;

            if (OnPageLoadEnded != null)
                OnPageLoadEnded(this, new OnPageLoadEndedArgs(status));
        }

        #endregion Implementation of CefJavaScriptExtension

        #region Implementation of ISioClient

        public ISioClientHost SioClientHost { get; private set; }
        public string SioClientName => GetType().FullName;
        public string ActiveStateName => _activeStateName;

        #endregion Implementation of ISioClient

        #region SIO CLIENT CONSTRUCTORS

        public MeetingJavaScriptExtension(ISioClientHost host)
        {
            SioClientHost = host;
            // The cache maps CacheID to temporary HTML export files. It is filled by
            // GetItemHtmlContent and emptied by DeleteHtmlTempCache and Dispose.
            _cache = new Dictionary<string, OutlookHtmlCache>();
        }

        #endregion SIO CLIENT CONSTRUCTORS

        #region SIO EVENTS

        /// <summary>
        ///     EVENT interface=SidebarInOutlook; name=ItemCloseAttempt; type=instance;
        ///     desc=Triggered when the Outlook item user is editing is about to be closed.
        ///     param0=Id for the EVENT being triggered; type=Int; desc=id;
        ///     param1=Specifies whether or not the EVENT has to be acknowledged; type=Boolean; desc=ack;
        ///     param2=Info about the affected Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        /// </summary>
        [HtmlReportJavaScriptEvent(SubNameSpace = "Meeting", ScriptName = "onItemCloseAttempt")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnItemCloseAttempt(SidebarInOutlookEventArgs args)
        {
            var sioEvent = args.Event;

            var objKeyJson = JsonConvert.SerializeObject(sioEvent.SubjectObjKey);

            // FireEvent is given the current method so it can find the HtmlReportJavaScriptEvent
            // attribute on it. This is why every event method is marked NoInlining: if the method
            // were inlined, GetCurrentMethod would return the caller, and that method has no
            // script name.
            FireEvent(MethodBase.GetCurrentMethod(), sioEvent.SeqNo, sioEvent.Acknowledge, objKeyJson);
        }

        /// <summary>
        ///     EVENT interface=SidebarInOutlook; name=ItemDeleteAttempt; type=instance;
        ///     desc=Triggered when the Outlook item user is editing is being deleted.
        ///     param0=Id for the EVENT being triggered; type=Int; desc=id;
        ///     param1=Specifies whether or not the EVENT has to be acknowledged; type=Boolean; desc=ack;
        ///     param2=Info about the affected Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        /// </summary>
        [HtmlReportJavaScriptEvent(SubNameSpace = "Meeting", ScriptName = "onDeleteAttempt")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnDeleteAttempt(SidebarInOutlookEventArgs args)
        {
            var sioEvent = args.Event;

            var objKeyJson = JsonConvert.SerializeObject(sioEvent.SubjectObjKey);

            FireEvent(MethodBase.GetCurrentMethod(), sioEvent.SeqNo, sioEvent.Acknowledge, objKeyJson);
        }

        /// <summary>
        ///     EVENT interface=SidebarInOutlook; name=ItemWriteAttempt; type=instance;
        ///     desc=Triggered when the Outlook item user is editing is being saved.
        ///     param0=Id for the EVENT being triggered; type=Int; desc=id;
        ///     param1=Specifies whether or not the EVENT has to be acknowledged; type=Boolean; desc=ack;
        ///     param2=Info about the affected Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        /// </summary>
        [HtmlReportJavaScriptEvent(SubNameSpace = "Meeting", ScriptName = "onWriteAttempt")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnWriteAttempt(SidebarInOutlookEventArgs args)
        {
            var sioEvent = args.Event;

            var objKeyJson = JsonConvert.SerializeObject(sioEvent.SubjectObjKey);

            FireEvent(MethodBase.GetCurrentMethod(), sioEvent.SeqNo, sioEvent.Acknowledge, objKeyJson);
        }

        /// <summary>
        ///     EVENT interface=SidebarInOutlook; name=SendAttempt; type=instance;
        ///     desc=Triggered when the Outlook item type and PHX ID selected by the user in an Outlook appointment would prevent the item from being sent.
        ///     param0=Id for the EVENT being triggered; type=Int; desc=id;
        ///     param1=Specifies whether or not the EVENT has to be acknowledged; type=Boolean; desc=ack;
        ///     param2=Info about the affected Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        /// </summary>
        [HtmlReportJavaScriptEvent(SubNameSpace = "Meeting", ScriptName = "onSendAttempt")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnSendAttempt(SidebarInOutlookEventArgs args)
        {
            var sioEvent = args.Event;

            var objKeyJson = JsonConvert.SerializeObject(sioEvent.SubjectObjKey);

            FireEvent(MethodBase.GetCurrentMethod(), sioEvent.SeqNo, sioEvent.Acknowledge, objKeyJson);
        }

        /// <summary>
        ///     EVENT interface=SidebarInOutlook; name=SelectionChanged; type=instance;
        ///     desc=Triggered when the selected Outlook item has changed.
        ///     param0=Id for the EVENT being triggered; type=Int; desc=id;
        ///     param1=Specifies whether or not the EVENT has to be acknowledged; type=Boolean; desc=ack;
        ///     param2=Info about the new selected Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        /// </summary>
        [HtmlReportJavaScriptEvent(SubNameSpace = "Meeting", ScriptName = "onSelectionChanged")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnSelectionChanged(SidebarInOutlookEventArgs args)
        {
            var sioEvent = args.Event;

            var objKeyJson = JsonConvert.SerializeObject(sioEvent.SubjectObjKey);

            // Unlike the other item events, selection changes are sent without the acknowledge
            // flag. The page only receives the sequence number and the item key, so it cannot hold
            // up this event.
            FireEvent(MethodBase.GetCurrentMethod(), sioEvent.SeqNo, objKeyJson);
        }

        /// <summary>
        ///     EVENT interface=SidebarInOutlook; name=Error; type=global;
        ///     desc=Triggered when an SIO event could not be properly handled.
        ///     param0=Error message; type=String; desc=msg;
        /// </summary>
        [HtmlReportJavaScriptEvent(SubNameSpace = "Meeting", ScriptName = "onError")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnError(string msg) => FireEvent(MethodBase.GetCurrentMethod(), msg);

        #endregion SIO EVENTS

        #region PRIVATE HELPERS

        /// <summary>
        /// Shared path for read-only functions. It expects exactly one argument, the JSON of an
        /// OutlookObjKey. It returns null, which the page sees as no value, when no link is
        /// connected, the argument count is wrong, the key is invalid, or there is no Outlook
        /// application. Exceptions are logged, reported to the page through OnError, and also
        /// produce null.
        /// </summary>
        private object RetrieveItemInformationProcess(
            Array arguments,
            Func<OutlookAppointment, object> fetchFunc,
            [CallerMemberName] string callerMethodName = "")
        {
            object result = null;
            string error = null;

            TPLogger.Debug(
                $"Executing function '{callerMethodName}' on '{(arguments.Length == 1 ? arguments.GetValue(0).ToString() : "Missing item key")}':");

            try
            {
                // Returning inside the try still skips the error report below, because no error
                // was set. The early exits above therefore never raise onError on the page.
                if (_link == null || arguments.Length != 1) return null;

                var objKey = JsonConvert.DeserializeObject<OutlookObjKey>(arguments.GetValue(0).ToString());

                if (objKey == null || !objKey.IsValid) return null;

                var app = Globals.OutlookApplication;

                if (app == null) return null;

                // FetchObject's result is cast with "as", so a key that resolves to something
                // other than an appointment gives null to fetchFunc. A fetchFunc that touches the
                // item then throws, and that exception is caught and reported through OnError.
                using (var item = app.FetchObject(objKey) as OutlookAppointment)
                {
                    result = fetchFunc(item);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(
                    $"Exception while calling '{callerMethodName}' on '{(arguments.Length == 1 ? arguments.GetValue(0).ToString() : "Missing item key")}':",
                    e);

                error = e.Message;
            }

            if (error != null) OnError(error);

            return result;
        }

        /// <summary>
        /// Shared path for functions that change the item. It returns true when the action ran, or
        /// when the item was not an appointment and the action was skipped. It returns null when no
        /// Outlook application or valid key is available, and false after an exception, which is
        /// also reported through OnError.
        /// </summary>
        private object SetItemInformationProcess(
            Array arguments,
            Action<OutlookAppointment, Array> setAction,
            [CallerMemberName] string callerMethodName = "")
        {
            string error = null;

            TPLogger.Debug(
                $"Executing function '{callerMethodName}' on '{(_link != null || arguments.Length >= 2 ? arguments.GetValue(0).ToString() : "Missing item key")}':");

            var result = false;

            try
            {
                SidebarOutlookApplication app = null;

                OutlookObjKey objKey = null;

                if (_link != null || arguments.Length >= 2)
                    objKey = JsonConvert.DeserializeObject<OutlookObjKey>(arguments.GetValue(0).ToString());

                if (objKey != null && objKey.IsValid)
                    app = Globals.OutlookApplication;

                if (app == null) return null;

                using (var item = app.FetchObject(objKey) as OutlookAppointment)
                {
                    // The whole argument array is handed to the action, so an action can read its
                    // extra parameters from index 1 onward, as SetResearchData does.
                    if (item != null) setAction(item, arguments);
                }

                result = true;
            }
            catch (Exception e)
            {
                TPLogger.Error(
                    $"Exception while calling '{callerMethodName}' on '{(_link != null || arguments.Length >= 2 ? arguments.GetValue(0).ToString() : "Missing item key")}':",
                    e);

                error = e.Message;
            }

            if (error != null) OnError(error);

            return result;
        }

        #endregion PRIVATE HELPERS

        #region SIO FUNCTIONS

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetVersionInfo;
        ///     desc=Retrieves information about the current version of the SIO client.
        ///     returns=The current version of the SIO client; type=String;
        ///     global=1;
        /// </summary>
        [HtmlReportJavaScriptFunction(ScriptName = "GetVersionInfo")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetVersionInfo(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_GetVersionInfo'");

            // This constant is the version string the page receives. Pages may compare against it,
            // so change it together with the script interface.
            result = Version;
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetItemHeader; type=instance;
        ///     desc=Retrieves the parsed array of headers related to an Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Mapping between headers' key and values; type=String; desc=JSON_object;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetItemHeader")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetItemHeader(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments,
                item => JsonConvert.SerializeObject(item.Headers, new JsonMilliSecDateTimeConverter()));
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=IsModified; type=instance;
        ///     desc=Retrieves a boolean flag indicating whether or not any values in the Outlook item has been modified.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Flag indicating if any changes have been made; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "IsModified")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_IsModified(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, (item) => item.IsModified);
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetUnsavedItemFeatures; type=instance;
        ///     desc=Retrieves the values that have been modified in an unsaved Outlook item (meeting request or meeting update).
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Flags describing the modified features in the Outlook item; type=Int; desc=enumOutlookAppointmentSnapshotModified,
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetUnsavedItemFeatures")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetUnsavedItemFeatures(Array arguments, ref object result)
        {
            // Reports which fields changed since the stored snapshot for the item's inspector.
            // When there is no stored snapshot, or a new one cannot be taken, the result is
            // UNMODIFIED, so the page cannot tell "nothing changed" from "unknown".
            result = RetrieveItemInformationProcess(arguments, item =>
            {
                // holds the changes modified
                var whatsModified = OutlookAppointmentSnapshot.Modified.UNMODIFIED;

                // get snapshot information
                var snapshotToCheck = Globals.OutlookApplication.AppointmentSnapshot(item.InspectorHandle);
                var itemSnapshot = new OutlookAppointmentSnapshot();

                if (snapshotToCheck != null && itemSnapshot.TakeSnapshot(item))
                {
                    whatsModified = itemSnapshot.GetChangedValues(snapshotToCheck);
                }

                return JsonConvert.SerializeObject(whatsModified);
            });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=WasReceived; type=instance;
        ///     desc=Retrieves a boolean flag indicating whether or not the Outlook item was received from someone else.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Flag indicating the Outlook item was received from someone else; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "WasReceived")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_WasReceived(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item => item.WasReceivedFromSomeoneElse);
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=HasThirdPartyID; type=instance;
        ///     desc=Retrieves whether or not the Outlook item has a third party ID.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Flag indicating if the Outlook item has a third party ID; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "HasThirdPartyID")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_HasThirdPartyID(Array arguments, ref object result)
        {
            // The flag is sent as the string form of the bool, "True" or "False", not as a JSON
            // boolean.
            result = RetrieveItemInformationProcess(arguments, item => item.HasThirdPartyID.ToString());
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetItemPermissions; type=instance;
        ///     desc=Retrieves the user's permissions on an Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=The user's permissions on an Outlook item; type=PLAIN_OBJECT; desc=OutlookItemPermissions;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetItemPermissions")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetItemPermissions(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item => JsonConvert.SerializeObject(item.Permissions));
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetItemType; type=instance;
        ///     desc=Retrieves the type of an Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=The type of the Outlook item; type=Int; desc=enumOutlookObjType;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetItemType")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetItemType(Array arguments, ref object result)
        {
            // The type is sent as its integer value in JSON, so the page must use the numeric
            // enum.
            result = RetrieveItemInformationProcess(arguments, item => JsonConvert.SerializeObject((int) item.Type));
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetSelection; global=1;
        ///     desc=Retrieves information about the currently selected Outlook item in the application.
        ///     returns=Info about the selected Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetSelection")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetSelection(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_GetSelection'");

            try
            {
                if (_link == null) return;

                // The selected item key is serialized as is, and can be null. With no link
                // connected, result is left as the caller passed it.
                result = JsonConvert.SerializeObject(_link.SioContext.CurrentSelectedItemKey);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=HookEvents; type=instance;
        ///     desc=Requests to handle or not an specific event type.
        ///     param0=Specifies the SIO event to be handled; type=Int; desc=enumSioEventType;
        ///     global=1;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "HookEvents")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_HookEvents(Array arguments, ref object result)
        {
            TPLogger.Debug(
                $"Executing function 'JavaScript_HookEvents' - eventTypes '{(_link != null && arguments.Length == 1 ? arguments.GetValue(0).ToString() : "Missing")}'");

            try
            {
                if (_link == null || arguments.Length != 1) return;

                // The integer is cast to the flags enum without checking its range. The page
                // chooses which event types the link raises, and a new value replaces the previous
                // set rather than adding to it.
                var eventTypes = (SidebarInOutlookEventType) Convert.ToInt32(arguments.GetValue(0).ToString());
                _link.HookedEvents = eventTypes;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=QualifyEvent; global=1;
        ///     desc=Replies to an SioEvent with a qualification on what to do about it.
        ///     param0=Specifies which event to qualifiy; type=Int; desc=id;
        ///     param1=Specifies the type of qualification; type=Int; desc=enumSioEventQualification;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "QualifyEvent")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_QualifyEvent(Array arguments, ref object result)
        {
            TPLogger.Debug(
                $"Executing function 'JavaScript_QualifyEvent' - seqNo '{(_link != null && arguments.Length == 2 ? arguments.GetValue(0).ToString() : "Missing")}' - qualification '{(_link != null && arguments.Length == 2 ? arguments.GetValue(1).ToString() : "Missing")}'");

            try
            {
                if (_link == null || arguments.Length != 2) return;

                // Both values arrive as strings or numbers from the page and are parsed with
                // Convert.ToInt32. A value that is not a number throws, and the error is only
                // logged.
                var seqNo = Convert.ToInt32(arguments.GetValue(0).ToString());
                var reply = (SidebarInOutlookEventQualification) Convert.ToInt32(arguments.GetValue(1).ToString());
                _link.QualifyEvent(seqNo, reply);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=RespondToEvent; global=1;
        ///     desc=Responds to an SioEvent that had to be acknowledged before to be executed.
        ///     param0=Specifies which event to respond to; type=Int; desc=id;
        ///     param1=Specifies the response type; type=Int; desc=enumSioEventResponse;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "RespondToEvent")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_RespondToEvent(Array arguments, ref object result)
        {
            // The log line parses the response before the try block. A response that is not a
            // number throws here, outside the catch.
            TPLogger.Debug(
                $"Executing function 'JavaScript_RespondToEvent' - seqNo '{(_link != null && arguments.Length == 2 ? arguments.GetValue(0).ToString() : "Missing")}' - response '{(_link != null && arguments.Length == 2 ? ((SidebarInOutlookEventResponse) Convert.ToInt32(arguments.GetValue(1).ToString())).ToString() : "Missing")}'");

            try
            {
                if (_link == null || arguments.Length != 2) return;

                // The sequence number must be the one delivered with an event sent with the
                // acknowledge flag. The response tells the link how to continue that pending
                // event.
                var seqNo = Convert.ToInt32(arguments.GetValue(0).ToString());
                var reply = (SidebarInOutlookEventResponse) Convert.ToInt32(arguments.GetValue(1).ToString());
                _link.RespondToEvent(seqNo, reply);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetItemAttachments; type=instance;
        ///     desc=Retrieves information about the attachments in an Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=The attachments sent with an Outlook item; type=LIST_OBJECT; desc={name,fileName};
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetItemAttachments")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetItemAttachments(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item =>
            {
                var listOfAttachments = new List<Attachment>();

                // The filter comes from ResearchMeetingAdapter. Each entry returned pairs an
                // attachment with its content, which is copied into the DTO unchanged.
                var filter = ResearchMeetingAdapter.GetExcludeAllAttachmentFilter();

                var attachments = item.FetchAllTheAttachments(filter);

                foreach (var attachment in attachments)
                {
                    var attachmentObj = attachment.Key;
                    var content = attachment.Value;
                    var a = new Attachment
                    {
                        DisplayName = attachmentObj.DisplayName,
                        FileName = attachmentObj.FileName,
                        Content = content
                    };
                    listOfAttachments.Add(a);
                }

                return JsonConvert.SerializeObject(listOfAttachments);
            });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetAttendees; type=instance;
        ///     desc=Retrieves information about the meeting attendees in an Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=The attendees in an Outlook item; type=LIST_OBJECT; desc={email,name,typeOfAttendee,isOrganizer};
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetAttendees")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetAttendees(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item =>
            {
                var listOfAttendees = new List<Attendee>();

                var attendees = item.Attendees;

                // Attendees are listed in the order the dictionary yields its keys. TypeOfAttendee
                // is sent as its integer value.
                foreach (var key in attendees.Keys)
                {
                    var attendee = attendees[key];
                    var a = new Attendee
                    {
                        Name = attendee.Name,
                        Email = attendee.AddressSMTP,
                        TypeOfAttendee = (int) attendee.TypeOfAttendee,
                        IsOrganizer = attendee.IsOrganizer
                    };
                    listOfAttendees.Add(a);
                }

                return JsonConvert.SerializeObject(listOfAttendees);
            });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetCalendarInfo; type=instance;
        ///     desc=Retrieves information about the Outlook calendar the appointment is being shown on.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Info about the owner and name of the calendar; type=PLAIN_OBJECT; desc={owner,name};
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetCalendarInfo")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetCalendarInfo(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item => JsonConvert.SerializeObject(new Calendar
            {
                Owner = item.CalendarOwner?.Name,
                Name = item.CalendarName
            }));
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetItemUniqueId; type=instance;
        ///     desc=Retrieves the unique ID of the Outlook item, usually for use in querying the meeting topics information.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=The unique ID for the Outlook item; type=String;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetItemUniqueId")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetItemUniqueId(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item => item.UniqueID);
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetItemContent; type=instance;
        ///     desc=Retrieves the text content from the Outlook item, shown as the Body of the email.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=The text content for the Outlook item; type=String;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetItemContent")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetItemContent(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item => item.PlainTextContent);
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetItemHtmlContent; type=instance;
        ///     desc=Retrieves the HTML content from the Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=The HTML content for the Outlook item; type=PLAIN_OBJECT; desc={cacheID,text,positionTags};
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetItemHtmlContent")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetItemHtmlContent(Array arguments, ref object result)
        {
            // The returned CacheID and position tags are the only way to fetch the images later,
            // and the temporary files behind them stay on disk until the page calls
            // DeleteHtmlTempCache.
            result = RetrieveItemInformationProcess(arguments, item =>
            {
                var htmlContent = item.HTMLContent;
                // The cache is keyed by the CacheID the item returns. Dictionary.Add throws on an
                // id that is already present; the helper catches this, reports it through OnError,
                // and the page receives null. Each entry stays until DeleteHtmlTempCache or
                // Dispose removes it.
                _cache.Add(htmlContent.CacheID, htmlContent.Cache);

                var content = new HtmlContent
                {
                    Text = htmlContent.Text, PositionTags = htmlContent.Cache?.MatchingTagImagePath?.Keys.ToList(),
                    CacheID = htmlContent.CacheID
                };

                return JsonConvert.SerializeObject(content);
            });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=GetHtmlImage; global=1;
        ///     desc=Retrieves the Base64 encoded content from an image in an Outlook item.
        ///     param0=Id of the HTML content request from the image is going to be retrieved from; type=String;
        ///     param1=Position of the image within the HTML content; type=Int;
        ///     returns=The Base64 encoding of the image content; type=String;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "GetHtmlImage")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_GetHtmlImage(Array arguments, ref object result)
        {
            TPLogger.Debug(
                $"Executing function 'JavaScript_GetHtmlImage' - cacheID '{(arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing")}' - positionTag '{(arguments.Length >= 2 ? arguments.GetValue(1).ToString() : "Missing")}'");

            result = null;

            try
            {
                // Both the cache id and the position tag are required. Any other argument count
                // leaves result null.
                if (_link == null || arguments.Length != 2) return;

                var cacheID = arguments.GetValue(0).ToString();

                // An unknown cache id or tag is thrown so it is logged in the catch below. The
                // page is not notified and receives undefined, because result stays null.
                if (!_cache.ContainsKey(cacheID))
                    throw new ArgumentException($"Cache identifier '{cacheID}' does not exist.");

                var positionTag = arguments.GetValue(1).ToString();

                if (!_cache[cacheID].MatchingTagImagePath.ContainsKey(positionTag))
                    throw new ArgumentException($"Position tag '{positionTag}' does not exist.");

                // The image is read from the temporary file recorded for the tag and returned as
                // Base64. The stream is closed before the method returns.
                using (var src = File.OpenRead(_cache[cacheID].MatchingTagImagePath[positionTag]))
                {
                    result = OutlookItem.Base64FileTransformer(src);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);

                // NOTE: default result value in C# function means undefined
            }
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=DeleteHtmlTempCache; global=1;
        ///     desc=Deletes the cache generated when trying to retrieve the HTML content of an Outlook item.
        ///     param0=Id of the HTML content request from the image is going to be retrieved from; type=String;
        ///     returns=Flag indicating if the cache has been released or not; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "DeleteHtmlTempCache")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_DeleteHtmlTempCache(Array arguments, out object result)
        {
            TPLogger.Debug(
                $"Executing function 'JavaScript_DeleteHtmlTempCache' - cacheID '{(arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing")}'");

            // false is the answer for every failed path: no link, no id, an unknown id, or an
            // exception.
            result = false;

            try
            {
                if (_link == null || arguments.Length < 1) return;

                var cacheID = arguments.GetValue(0).ToString();

                result = DeleteHtmlTempCache(cacheID);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);

                result = false;
            }
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=ClearResearchData; type=instance;
        ///     desc=Removes the research data from the Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "ClearResearchData")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_ClearResearchData(Array arguments, ref object result)
        {
            result = SetItemInformationProcess(arguments, (item, updateArguments) =>
            {
                var adapter = new ResearchMeetingAdapter(item);
                adapter.ClearResearchData();
            });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=FetchResearchData; type=instance;
        ///     desc=Retrieves the research data on the Outlook item.
        ///     returns=The research data on the Outlook item; type=String; desc=JSON_object;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "FetchResearchData")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_FetchResearchData(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, (item) =>
            {
                var adapter = new ResearchMeetingAdapter(item);
                var data = adapter.FetchResearchData();
                return data;
            });
        }


        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=HasResearchData; type=instance;
        ///     desc=Checks whether or not research data has been set on the Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Flag indicating if the Outlook item has research data; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "HasResearchData")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_HasResearchData(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item =>
            {
                var adapter = new ResearchMeetingAdapter(item);
                return adapter.HasResearchData();
            });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=SetResearchData; type=instance;
        ///     desc=Replaces the research data on the Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     param1=The research data to be set on the Outlook item; type=String; desc=JSON_object;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "SetResearchData")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_SetResearchData(Array arguments, ref object result)
        {
            result = SetItemInformationProcess(arguments, (item, updateArguments) =>
            {
                var adapter = new ResearchMeetingAdapter(item);
                // The research data is the second argument and is passed through as a string
                // without being parsed here.
                adapter.SetResearchData(updateArguments.GetValue(1).ToString());
            });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=MarkAsModified; type=instance;
        ///     desc=Marks the Outlook item as modified.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "MarkAsModified")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_MarkAsModified(Array arguments, ref object result)
        {
            result = SetItemInformationProcess(arguments, (item, updateArguments) => { item.MarkAsModified(); });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=CompareEntryIDs; global=1;
        ///     desc=Determines if two entry ID's refer to the same Outlook object.
        ///     param0=Info about one of the Outlook items; type=String;
        ///     param1=Info about the other Outlook item; type=String;
        ///     returns=Flag indicating if the Outlook items are the same; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "CompareEntryIDs")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_CompareEntryIDs(Array arguments, ref object result)
        {
            var areTheySame = false;
            string error = null;
            try
            {
                // Exactly two entry ids are required. Otherwise the result is false, and no error
                // is reported.
                if (arguments.Length != 2) return;

                var app = Globals.OutlookApplication;

                if (app == null) return;

                var entryID1 = arguments.GetValue(0).ToString();
                var entryID2 = arguments.GetValue(1).ToString();
                areTheySame = app.CompareEntryIDs(entryID1, entryID2);
            }
            catch (Exception e)
            {
                error = $"Exception when calling {nameof(JavaScript_CompareEntryIDs)}: {e.Message}";
                TPLogger.Error($"Exception when calling {nameof(JavaScript_CompareEntryIDs)}: ", e);
            }

            // Errors are reported to the page through OnError, and the result is still set to
            // false.
            if (error != null) OnError(error);

            result = areTheySame;
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=RequestSaveItem; type=instance;
        ///     desc=Sends a request to the Outlook application to save the specified Outlook item.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Flag indicating if the request was sent; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "RequestSaveItem")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_RequestSaveItem(Array arguments, ref object result)
        {
            TPLogger.Debug(
                $"Executing function 'JavaScript_RequestSaveItem' on '{(arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing item key")}'");

            var saved = false;

            try
            {
                var app = (SidebarOutlookApplication) null;

                OutlookObjKey objKey = null;

                // Both a connected link and at least one argument are needed before the key is
                // parsed. Otherwise objKey stays null and the method ends with false.
                if (_link != null && arguments.Length >= 1)
                {
                    var objKeyStr = arguments.GetValue(0).ToString();

                    objKey = JsonConvert.DeserializeObject<OutlookObjKey>(objKeyStr);
                }

                if (objKey != null && objKey.IsValid)
                    app = Globals.OutlookApplication;

                if (app == null) return;

                // The save work is queued on the dispatcher at ContextIdle priority and runs
                // later, not inside this call. Any failure inside the lambda reaches the page only
                // through OnError; it never reaches the return value.
                SidebarUtilities.InvokeOnDispatcher(
                    () =>
                    {
                        string error = null;

                        try
                        {
                            // The item is fetched again inside the dispatcher call, using the key
                            // captured by the closure. It is disposed before the lambda returns,
                            // and a key that no longer resolves to an appointment ends the call
                            // quietly.
                            using (var item = app.FetchObject(objKey) as OutlookAppointment)
                            {
                                if (item == null) return;

                                // Meetings may need a send rather than a plain save. Other
                                // appointments are always saved directly.
                                if (item.IsMeeting)
                                {
                                    var previousSnapshot =
                                        Globals.OutlookApplication.AppointmentSnapshot(item.InspectorHandle);
                                    var itemSnapshot = new OutlookAppointmentSnapshot();

                                    // A send is simulated only when the current snapshot differs
                                    // from the stored one in a field covered by
                                    // ChangeRequiresSendFilter. If no stored snapshot exists, or a
                                    // new one cannot be taken, the code falls back to the
                                    // simulated send and leaves it to Outlook to cancel.
                                    if (previousSnapshot != null && itemSnapshot.TakeSnapshot(item))
                                    {
                                        // check what changes were made since the last time the item was saved
                                        var modifiedCheck = itemSnapshot.GetChangedValues(previousSnapshot);

                                        if ((modifiedCheck & OutlookAppointmentSnapshot.ChangeRequiresSendFilter) !=
                                            OutlookAppointmentSnapshot.Modified.UNMODIFIED)
                                            // whatever was changed in the unsaved items requires being sent, so Outlook simulates a send to trigger the sender confirmation
                                            // NOTE: new meetings and meeting updates that had previously been saved will not require a send because the IsMeetingChanged will be false
                                            item.ReportEvent(OutlookAppointmentEventType.ACTION_ACCEPT, true);
                                        else
                                            // whatever was changed in the unsaved item does not require being sent, so we only save the item
                                            item.Save();
                                    }
                                    else
                                        // try to save the item and let Outlook cancel the save if it is necessary
                                        item.ReportEvent(OutlookAppointmentEventType.ACTION_ACCEPT, true);
                                }
                                else
                                {
                                    item.Save();
                                }
                            }
                        }
                        catch (System.Runtime.InteropServices.COMException e)
                        {
                            // if its an error by the user to abort saving or sending, we suppress notification to not show an error popup to the user
                            string msg = e.Message;
                            // A COM error whose message contains E_ABORT is treated as the user
                            // cancelling the save or send. It is logged at Info level only and not
                            // passed to OnError, so the page gets no error for a cancel.
                            if (!msg.Contains("E_ABORT"))
                            {
                                TPLogger.Info($"Reported Exception: {e}");
                                error = msg;
                            }
                            else
                            {
                                TPLogger.Info($"Unreported Exception: {e}");

                            }
                        }
                        catch (Exception e)
                        {
                            error = e.Message;
                            TPLogger.Info(e);
                        }

                        if (error != null) OnError(error);
                    }, DispatcherPriority.ContextIdle);

                // This becomes true once the request is queued, not once the item is saved. A true
                // result means "request sent", which matches the documented return, even if the
                // later save fails or is cancelled.
                saved = true;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }

            result = saved;
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=IsSubjectOfEditor; type=instance;
        ///     desc=Returns true if the given item is being edited within the Outlook panel.
        ///     param0=Info about the Outlook item; type=PLAIN_OBJECT; desc=OutlookObjKey;
        ///     returns=Flag indicating whether or not the Outlook item object is the object being edited; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(SubNameSpace = "Meeting", ScriptName = "IsSubjectOfEditor")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_IsSubjectOfEditor(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item =>
            {
                // _link is read without a null check, but the helper only calls this lambda after
                // confirming a link is connected.
                var sioContext = _link.SioContext;
                var currentObjKey = sioContext.CurrentSelectedItemKey;

                // An item other than the current selection is never reported as the one being
                // edited. Only the current selection can return the editor flag.
                if (!item.Key.Equals(currentObjKey))
                    return false;

                return sioContext.IsSelectionSubjectOfEditor;
            });
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=SetUIHostTitle; global=1;
        ///     desc=Notifies the SIO plugin the description to be shown on the UI host object.
        ///     param0=The description to be set on the UI host object; type=String; desc=uiHostDescription;
        /// </summary>
        [HtmlReportJavaScriptFunction(ScriptName = "SetUIHostTitle")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_SetUIHostTitle(Array arguments, ref object result)
        {
            TPLogger.Debug(
                $"Executing function 'JavaScript_SetUIHostTitle' - title '{(arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing")}'");

            try
            {
                // No link is needed for this call. A missing argument throws and is only logged,
                // leaving the host title unchanged.
                var uiHostDescription = arguments.GetValue(0).ToString();

                SioClientHost.SioHostDescription = uiHostDescription;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        ///     FUNCTION interface=SidebarInOutlook; name=IsOnline; global=1;
        ///     desc=Returns true if the PHX user is online.
        ///     returns=Flag indicating whether or not the PHX user is online; type=Boolean;
        /// </summary>
        [HtmlReportJavaScriptFunction(ScriptName = "IsOnline")]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void JavaScript_IsOnline(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_IsOnline'");

            try
            {
                var online = false;

                // Without a connected link the answer is false rather than undefined.
                if (_link != null) online = _link.SioContext.IsOnline;

                result = online;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        #endregion SIO FUNCTIONS

        #region SIO LINK EVENT LISTENERS

        /// <summary>
        /// Routes each event raised by the link to the page event of the same kind. Event types not
        /// listed here are dropped without notice, so a new SidebarInOutlookEventType value needs
        /// its own case and its own page event before the page ever sees it.
        /// </summary>
        private void Link_OutlookEventTriggered(object sender, SidebarInOutlookEventArgs args)
        {
            if (args == null) return;

            switch (args.Event.EventType)
            {
                case SidebarInOutlookEventType.ItemDelete:
                    OnDeleteAttempt(args);
                    break;

                case SidebarInOutlookEventType.ItemWrite:
                    OnWriteAttempt(args);
                    break;

                case SidebarInOutlookEventType.Send:
                    OnSendAttempt(args);
                    break;

                case SidebarInOutlookEventType.ItemClose:
                    OnItemCloseAttempt(args);
                    break;

                case SidebarInOutlookEventType.SelectionChange:
                    OnSelectionChanged(args);
                    break;
            }
        }

        private void Link_OutlookEventErrorTriggered(object sender, SidebarInOutlookErrorEventArgs args)
        {
            if (args == null) return;

            OnError(args.Error);
        }

        #endregion SIO LINK EVENT LISTENERS

        /// <summary>
        /// Connecting a new link first unsubscribes from any previous one, so events from the old
        /// link never reach this extension.
        /// </summary>
        public void ConnectSioLink(ISidebarInOutlookLink link)
        {
            if (_link != null) DisconnectSioLink();

            _link = link;

            _link.OutlookEventHandler += Link_OutlookEventTriggered;
            _link.OutlookEventErrorHandler += Link_OutlookEventErrorTriggered;
        }

        public void DisconnectSioLink()
        {
            if (_link == null) return;

            // Handlers are removed before the reference is cleared, so the old link keeps no
            // reference back to this extension.
            _link.OutlookEventErrorHandler -= Link_OutlookEventErrorTriggered;
            _link.OutlookEventHandler -= Link_OutlookEventTriggered;

            _link = null;
        }

        public void Dispose()
        {
            // The keys are copied with ToList first, because DeleteHtmlTempCache removes entries
            // while the loop runs. Iterating the live key collection would throw.
            foreach (var item in _cache.Keys.ToList()) DeleteHtmlTempCache(item);

            // The cache is cleared before the link is disconnected. Temporary files are removed
            // even if the link was never connected.
            DisconnectSioLink();
        }
    }
}
