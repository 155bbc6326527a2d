/*
 * Bridges an HTML page hosted in the Outlook sidebar to Outlook item data and sidebar events.
 * Methods marked with HtmlReportJavaScriptFunctionAttribute take the page's arguments as an Array
 * and hand back a value through result. Many of them turn a JSON item key into a live OutlookItem
 * through RetrieveItemInformationProcess, run a small projection and return plain strings or JSON.
 * JavaScript_Call takes a single JSON request and routes it through DoLegacyCall and
 * LegacyRetrieveItemInformationProcess, answering with a status object. Every function except Call
 * does nothing useful until ConnectSioLink has set _link, and once connected,
 * OutlookEventTriggered forwards link events to the page through the On* event methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Outlook;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Chronos.Services;
using BelreVo.Chronos.Services.Sync;

using Newtonsoft.Json;

namespace BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions
{
    public partial class StandardJavaScriptExtension : HtmlReportJavaScriptExtension, ISioClient
    {
        #region Private constants

        /// <summary>
        /// Script-side root names under which the functions and promise variants are exposed. The
        /// page refers to them by these exact strings.
        /// </summary>
        private const string JavaScriptNameSpace = "ALVATEC.Sidebar.Outlook";
        private const string JavaScriptPromiseNameSpace = "ALVATEC.promise.Sidebar.Outlook";

        #endregion
        #region Public events

        /// <summary>
        /// Raised by the CurrentStateName setter only when the value really changes. The event
        /// carries only EventArgs.Empty, so handlers read the new value through ActiveStateName.
        /// </summary>
        public event EventHandler<EventArgs> ActiveStateNameUpdated;
        /// <summary>
        /// Raised by PageLoadEnded with the page's status, and only after the page has set a state
        /// name.
        /// </summary>
        public event EventHandler<OnPageLoadEndedArgs> OnPageLoadEnded;

        #endregion

        #region Private member variables

        /// <summary>
        /// Maps each CacheID returned by GetItemHtmlContent to the record holding its temp file,
        /// temp folder and per-tag image paths. GetItemHtmlContent adds entries, GetHtmlImage reads
        /// them and DeleteHtmlTempCache removes them. An id handed to the page therefore stays
        /// usable until it is deleted.
        /// </summary>
        private readonly Dictionary<string, OutlookHtmlCache> _cache;

        #endregion

        #region Public properties

        /// <summary>
        /// Set once by the constructor to the host passed in. The private setter stops outside code
        /// from replacing it.
        /// </summary>
        public ISioClientHost SioClientHost { get; private set; }

        #endregion

        #region Private helper methods

        /// <summary>
        /// Returns false for an unknown id and changes nothing. For a known id, success starts
        /// false and only the file deletion can make it true. The folder result is then ANDed in.
        /// Example: file true and folder true gives true; file true and folder false gives false;
        /// no file path but a folder gives false.
        /// </summary>
        private bool DeleteHtmlTempCache(string cacheID)
        {
            if (!_cache.ContainsKey(cacheID))
                return false;

            bool success = false;

            // The cache entry is removed whether or not the files could be deleted, so a failed
            // deletion is not retried by Dispose.
            if (_cache[cacheID].FilePath != null)
                success = Exporting.DeleteTempFile(_cache[cacheID].FilePath);

            // The non-short-circuit & keeps the folder deletion's outcome combined with the
            // file's. The result is true only when both succeed.
            if (_cache[cacheID].FolderPath != null)
                success = Exporting.DeleteTempFolder(_cache[cacheID].FolderPath) & success;

            // Removal comes after the deletion attempts so the paths can still be read above. From
            // here on, GetHtmlImage rejects this id.
            _cache.Remove(cacheID);

            return success;
        }

        #endregion

        #region HtmlReportJavaScriptExtension overridden methods

        #region Miscellaneous members

        /// <summary>
        /// Returns the constant root name. PromiseNamespace below does the same for the promise
        /// variant.
        /// </summary>
        public override string Namespace
        {
            get
            {
                return JavaScriptNameSpace;
            }
        }

        public override string PromiseNamespace
        {
            get
            {
                return JavaScriptPromiseNameSpace;
            }
        }

        /// <summary>
        /// Only a setter is overridden here, and the value is read back through ActiveStateName.
        /// The comparison is ordinal and so case-sensitive. Example: starting from null, setting
        /// "Main", then "Main", then "main" raises ActiveStateNameUpdated twice.
        /// </summary>
        public override string CurrentStateName
        {
            set
            {
                // Treats two nulls, or two ordinally equal strings, as no change.
                // ActiveStateNameUpdated then fires only on a real change.
                if (((value == null) && (_activeStateName == null)) ||
                    ((value != null) && (_activeStateName != null) && (String.CompareOrdinal(value, _activeStateName) == 0)))
                    return;

                // The field is assigned before the event is raised, so handlers that read
                // ActiveStateName see the new value.
                _activeStateName = value;
                if (ActiveStateNameUpdated != null)
                    ActiveStateNameUpdated(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Forwards the page's load status unchanged to OnPageLoadEnded subscribers.
        /// </summary>
        public override void PageLoadEnded(int status)
        {
            // Page-load notifications are dropped until the page has set a state name.
            if (_activeStateName == null)
                return;

            if (OnPageLoadEnded != null)
                OnPageLoadEnded(this, new OnPageLoadEndedArgs(status));
        }

        #endregion

        #endregion

        #region ISioClient impl.

        public string SioClientName
        {
            get
            {
                // The full type name identifies this client to its host.
                return GetType().FullName;
            }
        }

        /// <summary>
        /// Exposes the same field that CurrentStateName writes. It stays null until the page first
        /// sets a state, and until then PageLoadEnded stays silent.
        /// </summary>
        public string ActiveStateName
        {
            get
            {
                return _activeStateName;
            }
        }

        /// <summary>
        /// Stores the host and starts with no sync service and an empty HTML cache. The link and
        /// the sync service come later, through ConnectSioLink.
        /// </summary>
        public StandardJavaScriptExtension(ISioClientHost host)
        {
            SioClientHost = host;

            _syncService = null;
            // The cache starts empty, and only GetItemHtmlContent adds to it.
            _cache = new Dictionary<string, OutlookHtmlCache>();
        }

        #endregion
        #region Private helper methods

        /// <summary>
        /// CallerMemberName fills in the calling method's name for the log lines. The argument must
        /// be a single JSON OutlookObjKey, and any failure yields null.
        /// </summary>
        private object RetrieveItemInformationProcess(Array arguments, Func<OutlookItem, object> fetchFunc, [CallerMemberName] string callerMethodName = "")
        {
            // The log line is written before any check, so calls rejected below still leave a
            // trace naming the caller and the raw key.
            TPLogger.Debug(
                "Executing function '" + callerMethodName + "' on '" +
                (arguments.Length == 1 ? arguments.GetValue(0).ToString() : "Missing item key") + "':"
                );

            object responseData = null;

            try
            {
                // Without a connected link, or with anything other than exactly one argument, the
                // page receives null. For example, a call with two arguments returns null without
                // reading either one.
                if ((_link == null) || (arguments.Length != 1))
                    return null;

                // Malformed JSON throws here and ends in the catch below, which also yields null.
                // JSON that parses but fails IsValid returns null without an error log.
                OutlookObjKey itemKey = JsonConvert.DeserializeObject<OutlookObjKey>(arguments.GetValue(0).ToString());
                if ((itemKey == null) || (!itemKey.IsValid))
                    return null;

                // The application is read on each call, so a missing application affects only this
                // call.
                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return null;

                // The item is disposed right after fetchFunc, so fetchFunc must return plain data,
                // not live item objects.
                using (OutlookItem item = (outlookApp.FetchObject(itemKey) as OutlookItem))
                    responseData = (item != null ? fetchFunc(item) : null);
            }
            catch (Exception ex)
            {
                // Exceptions thrown inside fetchFunc land here too, so a failing projection
                // returns null to the page instead of propagating.
                TPLogger.Error(
                    "Exception while calling '" + callerMethodName + "' on '" +
                    (arguments.Length == 1 ? arguments.GetValue(0).ToString() : "Missing item key") + "':", ex
                    );
            }

            // Null when any step above bailed out or threw; otherwise whatever fetchFunc produced.
            return responseData;
        }

        /// <summary>
        /// Legacy counterpart of RetrieveItemInformationProcess. The whole request JSON is parsed
        /// again, this time as a single-parameter call, and the item identifiers are taken from
        /// Parameter. Unlike the newer helper it does not check _link, and it logs exceptions
        /// without a caller name.
        /// </summary>
        private LegacyReturnResponseBase LegacyRetrieveItemInformationProcess(string query, Func<OutlookItem, LegacyReturnResponseBase> fetchFunc)
        {
            LegacyReturnResponseBase returnPayload = null;

            try
            {
                // If the whole request deserializes to null, reading Parameter throws and the
                // catch turns that into a null payload.
                LegacyItem legacyCallArg = JsonConvert.DeserializeObject<LegacyCallArgsSingle<LegacyItem>>(query).Parameter;
                if (legacyCallArg == null)
                    return null;

                OutlookObjKey itemKey = null;
                // A PendingTracker, when present, takes precedence over the StoreID/ID pair for
                // locating the item.
                if (String.IsNullOrEmpty(legacyCallArg.PendingTracker))
                    itemKey = new OutlookObjKey(legacyCallArg.StoreID, legacyCallArg.ID);
                else
                    itemKey = new OutlookObjKey(legacyCallArg.PendingTracker);

                // A key that fails IsValid returns null before the Outlook application is touched.
                if (!itemKey.IsValid)
                    return null;

                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return null;

                // As in the newer helper, the item is disposed as soon as fetchFunc returns, so
                // the payload must not keep the item itself.
                using (OutlookItem item = (outlookApp.FetchObject(itemKey) as OutlookItem))
                    returnPayload = (item != null ? fetchFunc(item) : null);
            }
            catch (Exception ex)
            {
                // Any exception not handled inside fetchFunc ends here and leaves the payload
                // null.
                TPLogger.Error(ex);
            }

            return returnPayload;
        }

        #endregion
        #region Events

        /// <summary>
        /// NoInlining makes MethodBase.GetCurrentMethod report this method itself rather than a
        /// caller it was inlined into. FireEvent then receives the method that carries this
        /// attribute.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HtmlReportJavaScriptEvent(SubNameSpace = "StandardView", ScriptName = "onProcessDocumentRequestReceived")]
        public void OnProcessDocumentRequestReceived(SidebarInOutlookEventArgs args)
        {
            SidebarInOutlookEvent eventObj = args.Event;
            // The subject key is sent as a JSON string next to SeqNo. SeqNo is the kind of
            // sequence number that JavaScript_RespondToEvent takes back.
            string serialisedOutlookObjKey = JsonConvert.SerializeObject(eventObj.SubjectObjKey);
            FireEvent(MethodBase.GetCurrentMethod(), eventObj.SeqNo, serialisedOutlookObjKey);
        }

        /// <summary>
        /// Each event method passes its own metadata through GetCurrentMethod. Each therefore needs
        /// its own method and ScriptName, and moving the FireEvent call into a shared helper would
        /// report the helper instead.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HtmlReportJavaScriptEvent(SubNameSpace = "StandardView", ScriptName = "onParsingInitialised")]
        public void OnParsingInitialised(SidebarInOutlookEventArgs args)
        {
            SidebarInOutlookEvent eventObj = args.Event;
            string serialisedOutlookObjKey = JsonConvert.SerializeObject(eventObj.SubjectObjKey);
            FireEvent(MethodBase.GetCurrentMethod(), eventObj.SeqNo, serialisedOutlookObjKey);
        }

        /// <summary>
        /// Raised for ParsingCompleted, with the same payload of sequence number and serialized
        /// subject key.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HtmlReportJavaScriptEvent(SubNameSpace = "StandardView", ScriptName = "onParsingCompleted")]
        public void OnParsingCompleted(SidebarInOutlookEventArgs args)
        {
            SidebarInOutlookEvent eventObj = args.Event;
            string serialisedOutlookObjKey = JsonConvert.SerializeObject(eventObj.SubjectObjKey);
            FireEvent(MethodBase.GetCurrentMethod(), eventObj.SeqNo, serialisedOutlookObjKey);
        }

        /// <summary>
        /// Raised for SelectionChange. A null subject key is still serialized, which gives the JSON
        /// text null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HtmlReportJavaScriptEvent(SubNameSpace = "StandardView", ScriptName = "onSelectionChanged")]
        public void OnSelectionChanged(SidebarInOutlookEventArgs args)
        {
            SidebarInOutlookEvent eventObj = args.Event;
            string serialisedOutlookObjKey = JsonConvert.SerializeObject(eventObj.SubjectObjKey);
            FireEvent(MethodBase.GetCurrentMethod(), eventObj.SeqNo, serialisedOutlookObjKey);
        }

        #endregion
        #region Private helper methods

        /// <summary>
        /// Parses only the common part of a legacy request, which is enough to read Method. Invalid
        /// JSON is logged and gives null, which sends DoLegacyCall down its BadRequest path.
        /// </summary>
        private LegacyCallArgsBase DeserialiseInputAsBase(string query)
        {
            LegacyCallArgsBase callArgs = null;

            try
            {
                callArgs = JsonConvert.DeserializeObject<LegacyCallArgsBase>(query);
            }
            catch (Exception ex)
            {
                TPLogger.Error("Parsing input (base): " + ex);
            }

            return callArgs;
        }

        /// <summary>
        /// Runs one legacy request end to end: parse the method name, dispatch on it, and serialize
        /// a status payload. Exceptions inside are caught. Parse failures give BadRequest, unknown
        /// methods give MethodNotFound, and other failures give a hand-built InternalError string.
        /// </summary>
        private string DoLegacyCall(string query)
        {
            string jsonResponse = null;

            try
            {
                // Trailing and leading NUL characters are trimmed before parsing, because the JSON
                // parser rejects them.
                query = query.Trim('\0');

                LegacyCallArgsBase callArgs = DeserialiseInputAsBase(query);
                LegacyReturnResponseBase returnPayload = null;

                // Missing, unparsable or method-less input is answered with BadRequest before the
                // switch is reached.
                if ((callArgs == null) || (String.IsNullOrWhiteSpace(callArgs.Method)))
                {
                    returnPayload = new LegacyReturnResponseBase()
                        {
                            Status = LegacyStatusCode.BadRequest,
                            Msg = "Could not deserialise input JSON."
                        };

                    return JsonConvert.SerializeObject(returnPayload);
                }
                
                string method = callArgs.Method;
                if (!String.IsNullOrEmpty(method))
                {
                    // String switches compare exactly. A method name that differs from a case
                    // label only in letter case reaches default and gets MethodNotFound.
                    switch (method)
                    {
                        // Reports the link's current content item key and ignores any item named
                        // in the request.
                        case LegacyCallCurrentItem:
                            LegacyReturnResponseSingle<LegacyItem> returnSingleItemPayload = new LegacyReturnResponseSingle<LegacyItem>();

                            try
                            {
                                // Throws when no link is connected, which is reported as
                                // InternalError instead of failing the call.
                                returnSingleItemPayload.Value = new LegacyItem(_link.SioContext.CurrentContentItemKey);
                                returnSingleItemPayload.Status = LegacyStatusCode.OK;
                            }
                            catch(Exception)
                            {
                                returnSingleItemPayload.Status = LegacyStatusCode.InternalError;
                                returnSingleItemPayload.Msg = "An error occurred.";
                            }

                            // Stored in the base-typed variable, so the shared serialization at
                            // the end writes it out.
                            returnPayload = returnSingleItemPayload;
                            break;
                        case LegacyCallGetItemTitle:
                            // A null payload from the helper, for a bad key or missing item, is
                            // serialized as the JSON literal null.
                            returnPayload = LegacyRetrieveItemInformationProcess(query, item =>
                                {
                                    LegacyReturnResponseSingle<string> retPayload = new LegacyReturnResponseSingle<string>();

                                    try
                                    {
                                        retPayload.Value = item.Title;
                                        retPayload.Status = LegacyStatusCode.OK;
                                    }
                                    catch(Exception)
                                    {
                                        retPayload.Status = LegacyStatusCode.InternalError;
                                        retPayload.Msg = "An error occurred.";
                                    }

                                    return retPayload;
                                });
                            break;
                        // Follows the same pattern as the title case, but returns the item's
                        // header dictionary. Any dates in it are written by the final
                        // serialization's millisecond converter.
                        case LegacyCallGetItemHeader:
                            returnPayload = LegacyRetrieveItemInformationProcess(query, item =>
                                {
                                    LegacyReturnResponseSingle<Dictionary<string, object>> retPayload = new LegacyReturnResponseSingle<Dictionary<string, object>>();

                                    try
                                    {
                                        retPayload.Value = item.Headers;
                                        retPayload.Status = LegacyStatusCode.OK;
                                    }
                                    catch(Exception)
                                    {
                                        retPayload.Status = LegacyStatusCode.InternalError;
                                        retPayload.Msg = "An error occurred.";
                                    }

                                    return retPayload;
                                });
                            break;
                        // Returns the item's hypertext content as a string inside the status
                        // payload.
                        case LegacyCallGetItemContents:
                            returnPayload = LegacyRetrieveItemInformationProcess(query, item =>
                                {
                                    LegacyReturnResponseSingle<string> retPayload = new LegacyReturnResponseSingle<string>();

                                    try
                                    {
                                        retPayload.Value = item.HyperTextContent;
                                        retPayload.Status = LegacyStatusCode.OK;
                                    }
                                    catch (Exception)
                                    {
                                        retPayload.Status = LegacyStatusCode.InternalError;
                                        retPayload.Msg = "An error occurred.";
                                    }

                                    return retPayload;
                                });
                            break;
                        // Builds the same attachment list as JavaScript_GetItemAttachments,
                        // wrapped in a status payload. If FetchAllTheAttachments yields nothing,
                        // the reply is OK with an empty list.
                        case LegacyCallGetItemAttachments:
                            returnPayload = LegacyRetrieveItemInformationProcess(query, item =>
                                {
                                    LegacyReturnResponseSingle<List<Attachment>> retPayload = new LegacyReturnResponseSingle<List<Attachment>>();

                                    try
                                    {
                                        List<Attachment> attachments = new List<Attachment>();
                                        // Each pair holds an attachment and its content as a
                                        // string. Only the display name, file name and content are
                                        // passed on.
                                        foreach (KeyValuePair<OutlookAttachment, string> loopData in item.FetchAllTheAttachments())
                                        {
                                            OutlookAttachment attachment = loopData.Key;
                                            string fileContent = loopData.Value;

                                            var attach = new Attachment()
                                                {
                                                    DisplayName = attachment.DisplayName,
                                                    FileName = attachment.FileName,
                                                    Content = fileContent
                                                };
                                            attachments.Add(attach);
                                        }

                                        retPayload.Value = attachments;
                                        retPayload.Status = LegacyStatusCode.OK;
                                    }
                                    catch (Exception)
                                    {
                                        retPayload.Status = LegacyStatusCode.InternalError;
                                        retPayload.Msg = "An error occurred.";
                                    }

                                    return retPayload;
                                });
                            break;
                        // Unknown method names get MethodNotFound with no Msg.
                        default:
                            returnPayload = new LegacyReturnResponseBase()
                                {
                                    Status = LegacyStatusCode.MethodNotFound
                                };
                            jsonResponse = JsonConvert.SerializeObject(returnPayload);
                            break;
                    }
                }
                else
                {
                    returnPayload = new LegacyReturnResponseBase() { Status = LegacyStatusCode.BadRequest };
                    jsonResponse = JsonConvert.SerializeObject(returnPayload);
                }

                // This final serialization is the one returned for every branch, with dates in
                // milliseconds. It replaces any jsonResponse set earlier.
                jsonResponse = JsonConvert.SerializeObject(returnPayload, new JsonMilliSecDateTimeConverter());
            }
            catch (Exception ex)
            {
                // The exception is logged here, and the page receives only the generic message.
                TPLogger.Error(ex);
                // Built by hand so a reply still goes out when serialization itself was what
                // failed.
                jsonResponse = "{ \"Status\":\"" + LegacyStatusCode.InternalError.ToString() + "\", \"Msg\":\"Internal Error\" }";
            }

            return jsonResponse;
        }

        #endregion
        #region JavaScript methods

        /// <summary>
        /// Script-callable functions share this shape: the page's arguments arrive as an Array and
        /// the reply is written to result. The attribute supplies the sub-namespace and script
        /// name.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetItemType")]
        public void JavaScript_GetItemType(Array arguments, ref object result)
        {
            // The item type is sent as its integer value in JSON, for example "3", not as a name.
            result = RetrieveItemInformationProcess(arguments, item => JsonConvert.SerializeObject((int)(item.Type)));
        }

        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetItemTitle")]
        public void JavaScript_GetItemTitle(Array arguments, ref object result)
        {
            // The title goes back as a raw string, not JSON-encoded, unlike GetItemType whose
            // number is serialized.
            result = RetrieveItemInformationProcess(arguments, item => item.Title);
        }

        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetItemSender")]
        public void JavaScript_GetItemSender(Array arguments, ref object result)
        {
            // The reply is a JSON object with Name and Address, and the address is the sender's
            // SMTP form.
            result = RetrieveItemInformationProcess(arguments, item =>
                {
                    OutlookEntity sender = item.Sender;
                    // With no sender, both fields are empty strings, so the page always gets the
                    // same shape.
                    return JsonConvert.SerializeObject(
                        new
                            {
                                Name = (sender != null ? sender.Name : (String.Empty)),
                                Address = (sender != null ? sender.AddressSMTP : (String.Empty))
                            });
                });
        }

        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetItemHeader")]
        public void JavaScript_GetItemHeader(Array arguments, ref object result)
        {
            // Headers are cast to a plain dictionary, and dates are written through the
            // millisecond converter, the same way the legacy header call writes them.
            result = RetrieveItemInformationProcess(arguments, item => JsonConvert.SerializeObject((Dictionary<string, object>)item.Headers, new JsonMilliSecDateTimeConverter()));
        }

        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetItemContents")]
        public void JavaScript_GetItemContents(Array arguments, ref object result)
        {
            // The contents are returned raw as the item's hypertext, not wrapped in JSON.
            result = RetrieveItemInformationProcess(arguments, item => item.HyperTextContent);
        }

        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetItemAttachments")]
        public void JavaScript_GetItemAttachments(Array arguments, ref object result)
        {
            // Returns a JSON array of DisplayName, FileName and Content objects, one per
            // attachment, in the order FetchAllTheAttachments yields them.
            result = RetrieveItemInformationProcess(arguments, item =>
                {
                    List<Attachment> attachments = new List<Attachment>();
                    foreach (KeyValuePair<OutlookAttachment, string> loopData in item.FetchAllTheAttachments())
                    {
                        OutlookAttachment attachment = loopData.Key;
                        string fileContent = loopData.Value;

                        var attach = new Attachment()
                            {
                                DisplayName = attachment.DisplayName,
                                FileName = attachment.FileName,
                                Content = fileContent,
                            };
                        attachments.Add(attach);
                    }

                    return JsonConvert.SerializeObject(attachments);
                });
        }

        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetItemHtmlContent")]
        public void JavaScript_GetItemHtmlContent(Array arguments, ref object result)
        {
            // The returned JSON carries the text, the position tags and the CacheID. CacheID plus
            // a tag is what GetHtmlImage takes, and CacheID alone is what DeleteHtmlTempCache
            // takes.
            result = RetrieveItemInformationProcess(arguments, item =>
                {
                    OutlookHtmlContent rawData = item.HTMLContent;

                    // Dictionary.Add throws if the same CacheID is already present, in which case
                    // the call returns null. Each entry keeps temp files on disk until
                    // DeleteHtmlTempCache or Dispose removes it.
                    _cache.Add(rawData.CacheID, rawData.Cache);

                    // PositionTags is null, not an empty list, when either the cache record or its
                    // tag map is null, because of the null-conditional chain. When both exist, it
                    // lists the map's keys.
                    var htmlData = new HtmlContent()
                        {
                            Text = rawData.Text,
                            PositionTags = (rawData.Cache?.MatchingTagImagePath?.Keys.ToList()),
                            CacheID = rawData.CacheID
                        };

                    return JsonConvert.SerializeObject(htmlData);
                });
        }

        /// <summary>
        /// Takes a CacheID from GetItemHtmlContent and one of its position tags. On success, result
        /// holds what OutlookItem.Base64FileTransformer produces from the image file; otherwise it
        /// is null.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetHtmlImage")]
        public void JavaScript_GetHtmlImage(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_GetHtmlImage' - cacheID '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") +
                "' - positionTag '" +
                (arguments.Length >= 2 ? arguments.GetValue(1).ToString() : "Missing") + "'"
            );

            // Cleared first, so every early return or exception leaves null rather than the value
            // the caller passed in.
            result = null;

            try
            {
                // Exactly two arguments are required, so a call with extra arguments also yields
                // null.
                if ((_link == null) || (arguments.Length != 2))
                    return;

                string cacheID = arguments.GetValue(0).ToString();
                // The exception is thrown only to reach the catch below and be logged. The result
                // stays null.
                if (!_cache.ContainsKey(cacheID))
                    throw new ArgumentException("Cache identifier '" + cacheID + "' does not exist.");

                string positionTag = arguments.GetValue(1).ToString();
                // A missing tag takes the same throw-and-log path as a missing id. A record with
                // no tag map also fails here and is logged.
                if (!_cache[cacheID].MatchingTagImagePath.ContainsKey(positionTag))
                    throw new ArgumentException("Position tag '" + positionTag + "' does not exist.");

                // The image file is opened by the path stored for the tag, so it must still exist.
                // It is deleted once the cache entry is removed.
                using (System.IO.FileStream fileStream = System.IO.File.OpenRead(_cache[cacheID].MatchingTagImagePath[positionTag]))
                {
                    result = OutlookItem.Base64FileTransformer(fileStream);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// The out parameter makes result assigned on every path. It is true only when
        /// DeleteHtmlTempCache found the entry and its deletions counted as successful.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "DeleteHtmlTempCache")]
        public void JavaScript_DeleteHtmlTempCache(Array arguments, out object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_DeleteHtmlTempCache' - cacheID '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = false;

            try
            {
                // Unlike GetHtmlImage, more than one argument is accepted here, and only the first
                // is read.
                if ((_link == null) || (arguments.Length < 1))
                    return;

                string cacheID = arguments.GetValue(0).ToString();
                result = DeleteHtmlTempCache(cacheID);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                result = false;
            }
        }

        /// <summary>
        /// Returns a JSON array of attendee objects when the item is an appointment.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetAttendees")]
        public void JavaScript_GetAttendees(Array arguments, ref object result)
        {
            result = RetrieveItemInformationProcess(arguments, item =>
                {
                    // For items that are not appointments the reply is an empty string, not an
                    // empty JSON array.
                    if (!(item is OutlookAppointment))
                        return String.Empty;

                    List<Attendee> attendees = new List<Attendee>();
                    IDictionary<string, OutlookMeetingAttendee> retAttendees = ((OutlookAppointment)item).Attendees;
                    // Attendees come out in the dictionary's enumeration order. The keys
                    // themselves are not sent.
                    foreach (string key in retAttendees.Keys)
                    {
                        OutlookMeetingAttendee loopData = retAttendees[key];
                        Attendee attendee = new Attendee()
                            {
                                Name = loopData.Name,
                                Email = loopData.AddressSMTP,
                                TypeOfAttendee = (int)(loopData.TypeOfAttendee),
                                IsOrganizer = loopData.IsOrganizer
                            };
                        attendees.Add(attendee);
                    }

                    return JsonConvert.SerializeObject(attendees);
                });
        }

        /// <summary>
        /// Sends the link context's matched entities as JSON. Without a link, result is never
        /// assigned, so the caller keeps the value it passed in. GetContentSelection and
        /// GetSelection behave the same way.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetMatchedEntities")]
        public void JavaScript_GetMatchedEntities(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_GetMatchedEntities'");

            try
            {
                if (_link == null)
                    return;

                result = JsonConvert.SerializeObject(_link.SioContext.CurrentMatchedEntities);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the current content item key, the same value the legacy CurrentItem call
        /// reports.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetContentSelection")]
        public void JavaScript_GetContentSelection(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_GetContentSelection'");

            try
            {
                if (_link == null)
                    return;

                result = JsonConvert.SerializeObject(_link.SioContext.CurrentContentItemKey);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns CurrentSelectedItemKey from the link context, not CurrentContentItemKey as
        /// GetContentSelection does.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "GetSelection")]
        public void JavaScript_GetSelection(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_GetSelection'");

            try
            {
                if (_link == null)
                    return;

                result = JsonConvert.SerializeObject(_link.SioContext.CurrentSelectedItemKey);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Sets the link's hooked event types from a single argument given as the decimal text of
        /// an integer.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "HookEvents")]
        public void JavaScript_HookEvents(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_HookEvents' - eventTypes '" +
                (((_link != null) && (arguments.Length == 1)) ? arguments.GetValue(0).ToString() : "Missing") + "'"
            );

            try
            {
                if ((_link == null) || (arguments.Length != 1))
                    return;

                // The integer is cast to the enum without a range check, so a number with no
                // matching member is stored as it is. Non-numeric text throws FormatException,
                // which is logged and leaves HookedEvents unchanged.
                SidebarInOutlookEventType eventTypeMask = (SidebarInOutlookEventType)Convert.ToInt32(arguments.GetValue(0).ToString());
                _link.HookedEvents = eventTypeMask;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Passes the page's answer to an earlier event back to the link. The first argument is the
        /// sequence number and the second is the response code, both as decimal integer text.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "StandardView", ScriptName = "RespondToEvent")]
        public void JavaScript_RespondToEvent(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_RespondToEvent' - " +
                "seqNo '" + ((_link != null) && (arguments.Length == 2) ? arguments.GetValue(0).ToString() : "Missing") +
                "' - response '" + ((_link != null) && (arguments.Length == 2) ? arguments.GetValue(1).ToString() : "Missing") + "'"
            );

            try
            {
                if ((_link == null) || (arguments.Length != 2))
                    return;
                
                int seqNo = Convert.ToInt32(arguments.GetValue(0).ToString());
                // As in HookEvents, the response integer is cast without validation. A parse
                // failure is logged and nothing reaches the link.
                SidebarInOutlookEventResponse response = (SidebarInOutlookEventResponse)Convert.ToInt32(arguments.GetValue(1).ToString());
                
                _link.RespondToEvent(seqNo, response);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Entry point for the legacy call protocol. It takes one JSON string and sets result to a
        /// JSON reply. Only an exception escaping these checks leaves result as it was passed.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "", ScriptName = "Call")]
        public void JavaScript_Call(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_Call'");

            try
            {
                // Legacy callers always get a JSON status object back, even for a malformed call.
                if (arguments.Length != 1)
                {
                    LegacyReturnResponseBase returnPayload = new LegacyReturnResponseBase()
                        {
                            Status = LegacyStatusCode.BadRequest,
                            Msg = "Call method is malformed."
                        };
                    result = JsonConvert.SerializeObject(returnPayload);
                    return;
                }

                // Because of the as cast, a non-string argument such as a number gets the
                // BadRequest reply rather than being converted.
                string queryString = (arguments.GetValue(0) as string);
                if (queryString == null)
                {
                    LegacyReturnResponseBase returnPayload = new LegacyReturnResponseBase()
                        {
                            Status = LegacyStatusCode.BadRequest,
                            Msg = "Expected string as parameter (in JSON format)."
                        };

                    result = JsonConvert.SerializeObject(returnPayload);
                    return;
                }

                result = DoLegacyCall(queryString);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion
        #region Connect/Disconnect control

        /// <summary>
        /// Handler attached to the link in ConnectSioLink. It forwards each listed event kind to
        /// its matching script event method.
        /// </summary>
        private void OutlookEventTriggered(object sender, SidebarInOutlookEventArgs args)
        {
            if (args == null)
                return;

            // Event types not listed are ignored. TriggerUpdated carries no data to the page.
            switch (args.Event.EventType)
            {
                case SidebarInOutlookEventType.ProcessDocumentRequestReceived:
                    OnProcessDocumentRequestReceived(args);
                    break;
                case SidebarInOutlookEventType.ParsingInitialised:
                    OnParsingInitialised(args);
                    break;
                case SidebarInOutlookEventType.ParsingCompleted:
                    OnParsingCompleted(args);
                    break;
                case SidebarInOutlookEventType.SelectionChange:
                    OnSelectionChanged(args);
                    break;
                case SidebarInOutlookEventType.TriggerUpdated:
                    OnTriggerUpdated(args);
                    break;
            }
        }

        /// <summary>
        /// Attaches to a link and obtains a sync service. The link must not be null, because the
        /// handler is attached to it immediately.
        /// </summary>
        public void ConnectSioLink(ISidebarInOutlookLink link)
        {
            // Reconnecting first detaches the old link, so handlers are never registered twice.
            if (_link != null)
                DisconnectSioLink();

            _link = link;
            _link.OutlookEventHandler += new EventHandler<SidebarInOutlookEventArgs>(OutlookEventTriggered);

            // A fresh sync service is fetched on every connect and disposed on disconnect. It may
            // be null, and the sync calls check for that.
            _syncService = ChronosFactory.FetchSyncService();
            // Sync handlers are attached only when the factory returned a service.
            if (_syncService != null)
            {
                _syncService.SubscriptionUpdateStarted += new EventHandler<SubscriptionUpdateStartArgs>(SyncService_SubscriptionUpdateStarted);
                _syncService.SubscriptionUpdateCompleted += new EventHandler<SubscriptionUpdateCompleteArgs>(SyncService_SubscriptionUpdateCompleted);
            }
        }

        /// <summary>
        /// Detaches from the link and disposes the sync service obtained in ConnectSioLink. A
        /// second call in a row does nothing, because it finds no link.
        /// </summary>
        public void DisconnectSioLink()
        {
            // Without a link nothing is torn down, including the sync service.
            if (_link == null)
                return;
            
            if (_syncService != null)
            {
                // Handlers are removed before disposal so no update event reaches this object
                // afterwards.
                _syncService.SubscriptionUpdateCompleted -= new EventHandler<SubscriptionUpdateCompleteArgs>(SyncService_SubscriptionUpdateCompleted);
                _syncService.SubscriptionUpdateStarted -= new EventHandler<SubscriptionUpdateStartArgs>(SyncService_SubscriptionUpdateStarted);
                _syncService.Dispose();
            }

            // Removing with a new delegate instance works because delegates compare equal when
            // their target and method match.
            _link.OutlookEventHandler -= new EventHandler<SidebarInOutlookEventArgs>(OutlookEventTriggered);
            // Clearing the field makes the link-checking script functions return early until the
            // next ConnectSioLink.
            _link = null;
        }

        #endregion
    }
}
