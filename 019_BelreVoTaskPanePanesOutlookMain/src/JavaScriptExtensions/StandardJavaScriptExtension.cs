/*
 * Bridges script code in a hosted HTML page to Outlook and to the Chronos subscription and sync
 * services. Each public method tagged with HtmlReportJavaScriptFunctionAttribute is exposed under
 * a script name, optionally inside a "Calendar" or "Chronos" sub-namespace. These methods take the
 * script's arguments as an Array and hand back a value through the ref or out result, most often a
 * JSON string. They share the _link Outlook context, the _syncService instance and a subscription
 * manager fetched from ChronosFactory and locked on every use. Failures inside the try blocks are
 * logged through TPLogger and never reach the script; the methods tagged HtmlReportJavaScriptEvent
 * push notifications back to the page through FireEvent.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Threading;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Outlook;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Chronos.Services;
using BelreVo.Chronos.Services.Sync;

using Newtonsoft.Json;

namespace BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions
{
    public partial class StandardJavaScriptExtension : ISioClient
    {
        #region Private member variables

        private const string LegacyCallCurrentItem = "CurrentItem";
        private const string LegacyCallGetItemTitle = "GetItemTitle";
        private const string LegacyCallGetItemContents = "GetItemContents";
        private const string LegacyCallGetItemHeader = "GetItemHeader";
        private const string LegacyCallGetItemAttachments = "GetItemAttachments";

        /// <summary>
        /// Connection to the Outlook sidebar context that supplies the current window, folder,
        /// online flag and trigger snapshot. When it is null, every method that depends on it
        /// returns early and leaves result at its initial value.
        /// </summary>
        private ISidebarInOutlookLink _link;
        /// <summary>
        /// Sync engine used by the Chronos sync functions; it is also the lock object, so those
        /// functions never run against it concurrently from this class. A null value turns each of
        /// them into a no-op.
        /// </summary>
        private SyncService _syncService;
        private string _activeStateName;

        #endregion
        #region IDisposable impl.

        /// <summary>
        /// Tears down the temporary HTML cache entries before disconnecting the link.
        /// </summary>
        public void Dispose()
        {
            // Iterates a copy of the cache keys, so the loop is unaffected if DeleteHtmlTempCache
            // changes _cache while the keys are being visited.
            foreach (string cacheID in new List<string>(_cache.Keys))
                DeleteHtmlTempCache(cacheID);
            
            DisconnectSioLink();
        }

        #endregion

        /// <summary>
        /// Shared path for calendar queries that take one JSON-encoded OutlookCalendarKey. The
        /// steps are: parse the key, build an OutlookObjKey, fetch the folder from Outlook, then
        /// project a value out of it with fetchFunc. Any failed step yields null rather than an
        /// exception.
        /// </summary>
        private object RetrieveFolderInfoProcess(Array arguments, Func<OutlookFolder, object> fetchFunc)
        {
            object responseData = null;

            try
            {
                // Exactly one argument is accepted; two or more are treated as malformed input,
                // not as extra data to ignore.
                if ((_link == null) || (arguments.Length != 1))
                    return null;

                // A non-string argument becomes null through the as cast, so it is rejected by the
                // whitespace check below instead of throwing.
                string serialisedParamData = (arguments.GetValue(0) as string);
                if (String.IsNullOrWhiteSpace(serialisedParamData))
                    return null;

                OutlookCalendarKey folderKey = JsonConvert.DeserializeObject<OutlookCalendarKey>(serialisedParamData);
                if (folderKey == null)
                    return null;

                // The store and entry IDs from the script are combined into the key form Outlook
                // lookups use, and IsValid screens out incomplete pairs before Outlook is touched.
                OutlookObjKey outlookObjKey = new OutlookObjKey(folderKey.StoreID, folderKey.EntryID);
                if (!outlookObjKey.IsValid)
                    return null;

                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return null;

                // fetchFunc runs while the folder is still inside the using block, so the value it
                // returns must be taken out before the folder is disposed. Returning a plain value
                // such as a string path or name meets that rule.
                using (OutlookFolder folder = (outlookApp.FetchObject(outlookObjKey) as OutlookFolder))
                    responseData = fetchFunc(folder);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }

            return responseData;
        }

        /// <summary>
        /// Sets the description the SIO host shows for this session from the first script argument.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(ScriptName = "SetUIHostTitle")]
        public void JavaScript_SetUIHostTitle(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_SetUIHostTitle' - title '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
            );

            try
            {
                // With no arguments, GetValue(0) throws, the catch logs it and the host
                // description stays unchanged.
                string hostDescription = arguments.GetValue(0).ToString();
                SioClientHost.SioHostDescription = hostDescription;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Reports the online flag from the link's SIO context, or false when there is no link.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(ScriptName = "IsOnline")]
        public void JavaScript_IsOnline(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_IsOnline'");

            try
            {
                bool isOnline = false;

                if (_link != null)
                    isOnline = _link.SioContext.IsOnline;

                result = isOnline;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the action that triggered the current sidebar context as a JSON JsTrigger
        /// holding the sub-id and its parameters. If there is no link or no snapshot, result is
        /// left as the caller passed it.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(ScriptName = "GetTrigger")]
        public void JavaScript_GetTrigger(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_GetTrigger'");

            try
            {
                if (_link == null)
                    return;

                SidebarOutlookContextSnapshot snapshot = _link.SioContext.LatestContextSnapshot;
                if (snapshot == null)
                    return;

                // Stays null when the snapshot has no action parameters, so the serialised trigger
                // then carries a null list rather than an empty one.
                IList<JsKeyValuePair> kvpList = null;
                if (snapshot.ActionParameters != null)
                {
                    NameValueCollection nvc = snapshot.ActionParameters;
                    kvpList = new List<JsKeyValuePair>();

                    int count = nvc.Count;
                    // Index-based reading keeps every entry of the NameValueCollection, including
                    // one with a null key. Get(i) joins multiple values under one key into a
                    // single comma-separated string.
                    for (int i = 0; i < count; i++)
                    {
                        kvpList.Add(new JsKeyValuePair(nvc.GetKey(i), nvc.Get(i)));
                    }
                }

                JsTrigger trigger = new JsTrigger(snapshot.ActionSubId, kvpList);
                result = JsonConvert.SerializeObject(trigger);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Asks the host to close this session.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(ScriptName = "CloseUIHostSession")]
        public void JavaScript_CloseUIHostSession(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_CloseUIHostSession'");

            try
            {
                // The closure request runs through the dispatcher at ContextIdle, the low WPF
                // priority used for work after the pending input and rendering items.
                SidebarUtilities.InvokeOnDispatcher(() =>
                    {
                        SioClientHost.RequestSioHostClosure();
                    }, DispatcherPriority.ContextIdle);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Switches the current Outlook Explorer window to the calendar named by a JSON
        /// OutlookCalendarKey. Result is true when the request was handed off and false when the
        /// key was unusable.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "Show")]
        public void JavaScript_ShowCalendar(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ShowCalendar' - CalKey '" + (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            // False is set first, so every early return and every caught exception reports
            // failure.
            result = false;

            try
            {
                string serialisedParamData = (arguments.GetValue(0) as string);
                if (String.IsNullOrWhiteSpace(serialisedParamData))
                    return;
                
                OutlookCalendarKey calendar = JsonConvert.DeserializeObject<OutlookCalendarKey>(serialisedParamData);
                if (calendar == null)
                    return;

                OutlookObjKey calendarKey = new OutlookObjKey(calendar.StoreID, calendar.EntryID);
                if (!calendarKey.IsValid)
                    return;

                // Outlook access happens inside the dispatcher callback, and the application,
                // _link and window are read again when the callback runs, not when the script
                // called.
                SidebarUtilities.InvokeOnDispatcher(() =>
                    {
                        SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                        if (outlookApp == null)
                            return;

                        if (_link == null)
                            return;

                        OutlookWindowRef windowRef = _link.SioContext.CurrentWindow;
                        // Only an Explorer window can display a folder; an inspector or any other
                        // window type makes the request a silent no-op.
                        if ((windowRef == null) || (windowRef.Type != OutlookHandleType.Explorer))
                            return;

                        using (OutlookFolder folder = (outlookApp.FetchObject(calendarKey) as OutlookFolder))
                        {
                            // A folder that no longer exists, or a key that resolves to something
                            // other than a folder, is skipped without reporting back.
                            if ((folder != null) && folder.Exists)
                                outlookApp.ShowFolder(windowRef.Handle, folder);
                        }
                    }, DispatcherPriority.ContextIdle);

                // The value only confirms the dispatch. The checks inside the callback can still
                // cancel the display without changing result.
                result = true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the sidebar's current folder as a JSON OutlookCalendarKey.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "GetCurrent")]
        public void JavaScript_GetCurrentCalendar(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_GetCurrentCalendar'");

            try
            {
                if (_link == null)
                    return;

                OutlookObjKey sidebarFolderKey = _link.SioContext.CurrentFolder;
                if (sidebarFolderKey == null)
                    return;

                // OutlookCalendarKey.Create can decline a key and return null, and then no result
                // is produced.
                OutlookCalendarKey calKey = OutlookCalendarKey.Create(sidebarFolderKey);
                if (calKey == null)
                    return;

                result = JsonConvert.SerializeObject(calKey);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Lists every calendar folder Outlook exposes.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "FetchAll")]
        public void JavaScript_FetchCalendars(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_FetchCalendars'");

            try
            {
                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return;

                OutlookCalendarFolderFilter filter = new OutlookCalendarFolderFilter();
                IList<OutlookObjKey> calendars = outlookApp.EnumerateAvailableFolders(filter);
                // With no calendars found, result is left untouched rather than set to an empty
                // array.
                if ((calendars == null) || (calendars.Count < 1))
                    return;

                IList<OutlookCalendarKey> calKeys = new List<OutlookCalendarKey>(calendars.Count);
                // Keys that Create turns down are dropped, so the output can be shorter than the
                // folder list.
                foreach (OutlookObjKey calendar in calendars)
                {
                    OutlookCalendarKey calKey = OutlookCalendarKey.Create(calendar);
                    if (calKey != null)
                        calKeys.Add(calKey);
                }

                // Each key is serialised on its own and the string array is then serialised again.
                // The page therefore gets a JSON array of JSON strings: for two calendars, result
                // looks like ["{...}","{...}"] and each element needs a second parse on the script
                // side.
                string[] calendarInfos = new string[calKeys.Count];
                int i = 0;
                foreach (OutlookCalendarKey calKey in calKeys)
                {
                    calendarInfos[i] = JsonConvert.SerializeObject(calKey);
                    i++;
                }

                result = JsonConvert.SerializeObject(calendarInfos);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the folder path of the calendar given as a JSON OutlookCalendarKey, or null when
        /// it cannot be resolved.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "GetPath")]
        public void JavaScript_GetCalendarPath(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_GetCalendarPath' - CalKey '" + (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = RetrieveFolderInfoProcess(arguments, item => item.Path);
        }

        /// <summary>
        /// Checks whether a calendar reached through the Explorer navigation pane lacks the needed
        /// permission. The argument is an array of exactly four path segments.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "IsPermissionMissing")]
        public void JavaScript_IsPermissionMissing(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_IsPermissionMissing'");

            try
            {
                if ((_link == null) || (arguments.Length != 1))
                    return;

                // The single argument must itself be an object array of length four; any other
                // shape leaves result unchanged.
                object[] parameterData = arguments.GetValue(0) as object[];
                if ((parameterData == null) || (parameterData.Length != 4))
                    return;

                // Each segment is converted with ToString, so numbers or other values supplied by
                // the script become their string forms in the path.
                string[] navigationPath = new string[(parameterData.Length)]; 
                for (int i = 0; i < navigationPath.Length; i++)
                    navigationPath[i] = parameterData[i].ToString();

                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return;

                OutlookWindowRef windowRef = _link.SioContext.CurrentWindow;
                if ((windowRef == null) || (windowRef.Type != OutlookHandleType.Explorer))
                    return;
                
                // Result is whatever the Outlook wrapper reports for this window and path, and it
                // is only set when all earlier checks pass.
                result = outlookApp.IsPermissionMissingFromNavigationPath(windowRef.Handle, navigationPath);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Resolves a four-segment navigation pane path in the current Explorer window to a
        /// calendar. The calendar comes back as a JSON OutlookCalendarKey.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "FetchUsingNavigationPath")]
        public void JavaScript_FetchUsingNavigationPath(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_FetchUsingNavigationPath'");

            try
            {
                if ((_link == null) || (arguments.Length != 1))
                    return;

                object[] parameterData = arguments.GetValue(0) as object[];
                if ((parameterData == null) || (parameterData.Length != 4))
                    return;

                // Same argument handling as IsPermissionMissing: one object array with exactly
                // four entries, each turned into a string.
                string[] navigationPath = new string[(parameterData.Length)]; 
                for (int i = 0; i < navigationPath.Length; i++)
                    navigationPath[i] = parameterData[i].ToString();

                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return;

                OutlookWindowRef windowRef = _link.SioContext.CurrentWindow;
                if ((windowRef == null) || (windowRef.Type != OutlookHandleType.Explorer))
                    return;
                
                OutlookObjKey folderKey = outlookApp.GetCalendarFromNavigationPath(windowRef.Handle, navigationPath);
                // When no folder matches the path, result stays as passed in rather than becoming
                // the JSON text null.
                if (folderKey != null)
                    result = JsonConvert.SerializeObject(OutlookCalendarKey.Create(folderKey));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns every calendar listed in the current Explorer window's navigation pane as a JSON
        /// array of path arrays. Each inner array is one string[] from
        /// EnumerateCalendarsInNavigationPane.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "FetchEntriesInNavigationPane")]
        public void JavaScript_FetchEntriesInNavigationPane(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_FetchEntriesInNavigationPane'");

            try
            {
                if (_link == null)
                    return;

                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return;

                OutlookWindowRef windowRef = _link.SioContext.CurrentWindow;
                if ((windowRef == null) || (windowRef.Type != OutlookHandleType.Explorer))
                    return;

                IList<string[]> navigationPaths = outlookApp.EnumerateCalendarsInNavigationPane(windowRef.Handle);
                // An empty listing leaves result unset, so the script cannot tell "no calendars"
                // from "no Explorer window".
                if ((navigationPaths == null) || (navigationPaths.Count < 1))
                    return;

                result = JsonConvert.SerializeObject(navigationPaths);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Same output shape as FetchEntriesInNavigationPane, but only for the calendars currently
        /// shown in the Explorer view.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "FetchSelectedEntriesInNavigationPane")]
        public void JavaScript_FetchSelectedEntriesInNavigationPane(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_FetchSelectedEntriesInNavigationPane'");

            try
            {
                if (_link == null)
                    return;

                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return;

                OutlookWindowRef windowRef = _link.SioContext.CurrentWindow;
                if ((windowRef == null) || (windowRef.Type != OutlookHandleType.Explorer))
                    return;

                IList<string[]> navigationPaths = outlookApp.EnumerateCalendarsInView(windowRef.Handle);
                if ((navigationPaths == null) || (navigationPaths.Count < 1))
                    return;

                result = JsonConvert.SerializeObject(navigationPaths);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Creates a calendar with the given name and answers with a JSON SuccessResponse.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "Create")]
        public void JavaScript_CreateCalendar(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'CreateCalendar' - Calendar name '" + (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            try
            {
                // A missing argument gives a null name, which the whitespace check below turns
                // into an error message rather than an exception.
                var calendarName = arguments.Length >= 1 ? arguments.GetValue(0).ToString() : null;
                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;

                SuccessResponse response = new SuccessResponse();
                // The three branches yield distinct messages, and CreateCalendar's own return
                // value is taken as the error text. For example, "  Team " is trimmed to "Team"
                // before creation, while "   " never reaches Outlook.
                if (string.IsNullOrWhiteSpace(calendarName))
                    response.ErrorMsg = "Calendar name cannot be empty.";
                else if (outlookApp == null)
                    response.ErrorMsg = "Outlook is not available.";
                else
                    response.ErrorMsg = outlookApp.CreateCalendar(calendarName.Trim());

                // Success is derived only from ErrorMsg being null, so a call that returns an
                // empty string still counts as a failure.
                response.Success = (response.ErrorMsg == null);
                result = JsonConvert.SerializeObject(response);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the calendar's name as it appears in the navigation pane, or null when the key
        /// cannot be resolved.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Calendar", ScriptName = "GetName")]
        public void JavaScript_GetCalendarName(Array arguments, out object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_GetCalendarName' - CalKey '" + (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = RetrieveFolderInfoProcess(arguments, item => item.NameAsNavigationPane);
        }

        /// <summary>
        /// Reports whether the subscription manager has loaded its subscriptions; result stays null
        /// if fetching the manager fails.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "AreSubscriptionsInitialised")]
        public void JavaScript_AreChronosSubscriptionsInitialised(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_AreChronosSubscriptionsInitialised'");

            result = null;

            try
            {
                // Each call fetches its own manager handle and disposes it. The lock on the
                // manager instance keeps this read from interleaving with the other Chronos
                // functions here that lock the same object.
                using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                {
                    bool isInited;
                    lock (subscriptionManager)
                        isInited = subscriptionManager.IsInited;

                    result = isInited;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the stored subscriptions that match an optional JSON Subscription filter, as a
        /// JSON array. No match leaves result unset.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "FetchSubscriptions")]
        public void JavaScript_FetchChronosSubscriptions(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_FetchChronosSubscriptions' - Search '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            try
            {
                Subscription searchArgs = null;
                // With no argument, searchArgs stays null and every subscription qualifies.
                if (arguments.Length > 0)
                    searchArgs = JsonConvert.DeserializeObject<Subscription>(arguments.GetValue(0).ToString());
                
                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return;

                IDictionary<int, Subscription> subscriptionPool;
                using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                {
                    lock (subscriptionManager)
                    {
                        // The subscriptions are loaded on demand under the lock, so the first
                        // fetch can also initialise the manager for later callers.
                        if (!subscriptionManager.IsInited)
                            subscriptionManager.Load();

                        subscriptionPool = subscriptionManager.Subscriptions;
                    }
                }

                // An empty pool leaves result as passed in.
                if ((subscriptionPool == null) || (subscriptionPool.Count <= 0))
                    return;

                var qualifiedSubs = new List<Subscription>();

                foreach (int id in subscriptionPool.Keys)
                {
                    Subscription subscription = subscriptionPool[id];

                    // Filter fields combine with AND, and an empty field matches anything: Id 0
                    // means any id, and empty Link, Owner or Type skip their ordinal,
                    // case-sensitive comparison. For example, a filter of {"Owner":"a"} with all
                    // other fields empty keeps exactly the subscriptions whose Owner is "a".
                    if ((searchArgs == null) ||
                        (((searchArgs.Id == 0) || (searchArgs.Id == id)) &&
                        ((String.IsNullOrEmpty(searchArgs.Link)) || (String.CompareOrdinal(searchArgs.Link, subscription.Link) == 0)) &&
                        ((String.IsNullOrEmpty(searchArgs.Owner)) || (String.CompareOrdinal(searchArgs.Owner, subscription.Owner) == 0)) &&
                        ((String.IsNullOrEmpty(searchArgs.Type)) || (String.CompareOrdinal(searchArgs.Type, subscription.Type) == 0))))

                        if (((searchArgs?.Calendar == null)) ||
                            ((String.IsNullOrEmpty(searchArgs.Calendar.StoreID)) || (String.CompareOrdinal(searchArgs.Calendar.StoreID, subscription.Calendar.StoreID) == 0)) &&
                            ((String.IsNullOrEmpty(searchArgs.Calendar.EntryID)) || (outlookApp.CompareEntryIDs(searchArgs.Calendar.EntryID, subscription.Calendar.EntryID))))
                            qualifiedSubs.Add(subscription);
                }

                if (qualifiedSubs.Count <= 0)
                    return;

                result = JsonConvert.SerializeObject(qualifiedSubs);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Stores a new subscription given as JSON and returns its id. The result codes are: 0 for
        /// unusable input or no Outlook, -2 for a shared calendar refused by the feature gate, -1
        /// for an invalid subscription, and otherwise the value from Subscribe.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "Subscribe")]
        public void JavaScript_ChronosSubscribe(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosSubscribe' - Subscription '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            // 0 is set first, so every early exit and every caught exception report 0.
            result = 0;

            try
            {
                if (arguments.Length <= 0)
                    return;
                
                Subscription subscription = JsonConvert.DeserializeObject<Subscription>(arguments.GetValue(0).ToString());
                if (subscription == null)
                    return;

                SidebarOutlookApplication outlookApp = Globals.OutlookApplication;
                if (outlookApp == null)
                    return;

                // The shared-calendar check only runs when the "Shared Calendar Subscription"
                // feature is missing or disabled; with the feature enabled, any calendar may be
                // subscribed. The cast assumes the host is a StandardControlViewModel, and any
                // other host throws into the catch.
                var permissionModel = ((StandardControlViewModel)SioClientHost).Container.AvailableFeatures.Fetch("Shared Calendar Subscription");
                if (permissionModel == null || !permissionModel.IsEnabled)
                {
                    bool calAccessReadOnly = false;

                    OutlookCalendarKey subcribeCalKey = subscription.Calendar;
                    // While the feature is off, a subscription without a calendar or with an
                    // invalid key stops here with result 0, before its own IsValid is consulted.
                    if (subcribeCalKey == null)
                        return;

                    OutlookObjKey folderKey = new OutlookObjKey(subcribeCalKey.StoreID, subcribeCalKey.EntryID);
                    if (!folderKey.IsValid)
                        return;

                    using (OutlookFolder calFolder = (outlookApp.FetchObject(folderKey) as OutlookFolder))
                    {
                        // If the folder cannot be fetched, calAccessReadOnly stays false and the
                        // subscription goes ahead.
                        if (calFolder != null)
                            calAccessReadOnly = calFolder.IsSharedCalendar;
                    }

                    if (calAccessReadOnly)
                    {
                        result = -2;
                        return;
                    }
                }

                int id = -1;
                if (subscription.IsValid)
                {
                    using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                    {
                        lock (subscriptionManager)
                        {
                            // Subscribe and Save run under one lock, so no other call here sees
                            // the new subscription before it is persisted. Save is only called for
                            // a positive id.
                            id = subscriptionManager.Subscribe(subscription);

                            if (id > 0)
                                subscriptionManager.Save();
                        }
                    }
                }

                result = id;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Removes the subscription with the given numeric id and reports whether it is gone
        /// afterwards.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "Unsubscribe")]
        public void JavaScript_ChronosUnsubscribe(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosUnsubscribe' - Id '" + (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = false;

            try
            {
                if (arguments.Length <= 0)
                    return;

                // A non-numeric argument makes Int32.Parse throw; the catch logs it and the result
                // stays false.
                int id = Int32.Parse(arguments.GetValue(0).ToString());
                
                using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                {
                    lock (subscriptionManager)
                    {
                        subscriptionManager.Unsubscribe(id);

                        // Success is judged by absence after the call, not by what Unsubscribe
                        // did. An id that was never present also yields true and triggers a Save.
                        bool didUnsubscribe = !subscriptionManager.Subscriptions.ContainsKey(id);
                        if (didUnsubscribe)
                            subscriptionManager.Save();

                        result = didUnsubscribe;
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the history records of one subscription as JSON, with dates in the millisecond
        /// form of JsonMilliSecDateTimeConverter.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "FetchSubscriptionHistory")]
        public void JavaScript_FetchSubscriptionHistory(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_FetchSubscriptionHistory' - Id '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = null;

            try
            {
                if (arguments.Length <= 0)
                    return;

                // Parsing failures end in the catch, with result left null.
                int id = Int32.Parse(arguments.GetValue(0).ToString());
                
                ISet<SubscriptionHistoryEntry> recordPool;
                using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                {
                    lock (subscriptionManager)
                    {
                        recordPool = subscriptionManager.FetchHistory(id);
                    }
                }

                result = JsonConvert.SerializeObject(recordPool, new JsonMilliSecDateTimeConverter());
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Starts the folder sync listener under the _syncService lock.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "StartSyncService")]
        public void JavaScript_StartSyncService(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_StartSyncService'");

            try
            {
                if (_syncService == null)
                    return;

                lock (_syncService)
                {
                    _syncService.StartFolderSyncListener();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "StopSyncService")]
        public void JavaScript_StopSyncService(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_StopSyncService'");

            try
            {
                if (_syncService == null)
                    return;

                // Stop and ShutdownFolderSyncListener run under one lock, so no other sync
                // function in this class can run between the two calls.
                lock (_syncService)
                {
                    _syncService.Stop();
                    _syncService.ShutdownFolderSyncListener();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Resets the sync service for the sidebar display mode.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "ResetSyncService")]
        public void JavaScript_ResetSyncService(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_ResetSyncService'");

            try
            {
                if (_syncService == null)
                    return;

                lock (_syncService)
                {
                    _syncService.Reset(SyncServiceDisplayMode.SIDEBAR);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the current update process info as JSON, with dates in millisecond form.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "SyncStatus")]
        public void JavaScript_SyncServiceStatus(Array arguments, ref object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_SyncServiceStatus'");

            try
            {
                if (_syncService == null)
                    return;

                lock (_syncService)
                {
                    result = JsonConvert.SerializeObject(
                        _syncService.GetCurrentUpdateProcessInfo(),
                        new JsonMilliSecDateTimeConverter());
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Starts a sync of one stored subscription, using the Id from the JSON subscription
        /// argument. Result stays 0 whether or not the sync starts.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "LaunchSyncSubscription")]
        public void JavaScript_ChronosLaunchSyncSubscription(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosLaunchSyncSubscription' - Subscription '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = 0;

            try
            {
                if (arguments.Length <= 0)
                    return;

                Subscription subscription = JsonConvert.DeserializeObject<Subscription>(arguments.GetValue(0).ToString());
                if (subscription == null)
                    return;

                if (Globals.OutlookApplication == null)
                    return;

                if (_syncService == null)
                    return;

                lock (_syncService)
                {
                    // Only subscription.Id is used; the other fields of the JSON argument are
                    // ignored.
                    _syncService.StartSyncSubscription(subscription.Id, SyncServiceDisplayMode.SIDEBAR);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Starts clearing one stored subscription by Id in the sidebar display mode. Like
        /// LaunchSyncSubscription, result stays 0 on every path.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "LaunchClearSubscription")]
        public void JavaScript_ChronosLaunchClearSubscription(Array arguments, ref object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosLaunchClearSubscription' - Subscription '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = 0;

            try
            {
                if (arguments.Length <= 0)
                    return;

                Subscription subscription = JsonConvert.DeserializeObject<Subscription>(arguments.GetValue(0).ToString());
                if (subscription == null)
                    return;

                if (Globals.OutlookApplication == null)
                    return;

                if (_syncService == null)
                    return;

                lock (_syncService)
                {
                    _syncService.StartClearSubscription(subscription.Id, SyncServiceDisplayMode.SIDEBAR);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Reads the stored reminder lead time. There is no try block here, so a failing settings
        /// read propagates to the script host.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "GetReminderInMinutes")]
        public void JavaScript_ChronosGetReminderInMinutes(Array arguments, out object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_ChronosGetReminderInMinutes'");
            result = OutlookSidebarSettings.ReminderInMinutes.Value;
        }

        /// <summary>
        /// Stores a reminder lead time in minutes and returns true only when the value is accepted.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "SetReminderInMinutes")]
        public void JavaScript_ChronosSetReminderInMinutes(Array arguments, out object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosSetReminderInMinutes' - ReminderInMinutes '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = false;

            try
            {
                if (arguments.Length < 1)
                    return;

                int reminderInMinutes = Int32.Parse(arguments.GetValue(0).ToString());

                // The upper bound works out as 60 * 24 * 365 = 525600 minutes. Both -1 and 525600
                // are accepted, and 525601 or -2 are refused with result false.
                if ((reminderInMinutes < -1) || (reminderInMinutes > (60 * 24 * 365))) // Valid: 'None' and one year from now
                    return;
                
                OutlookSidebarSettings.ReminderInMinutes.Value = reminderInMinutes;
                result = true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the default busy status as its enum member name.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "GetBusyStatus")]
        public void JavaScript_ChronosGetBusyStatus(Array arguments, out object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_ChronosGetBusyStatus'");
            result = OutlookSidebarSettings.BusyStatus.Value.ToString();
        }

        /// <summary>
        /// Stores a default busy status given as an enum name or number, refusing None.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "SetBusyStatus")]
        public void JavaScript_ChronosSetBusyStatus(Array arguments, out object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosSetBusyStatus' - BusyStatus '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = false;

            try
            {
                if (arguments.Length < 1)
                    return;

                Type enumType = typeof(OutlookAppointmentBusyStatus);
                // Enum.Parse is case-sensitive here and accepts numeric strings too. A number that
                // matches no member still parses without error, which is why IsDefined is checked
                // next.
                OutlookAppointmentBusyStatus busyStatus =
                    (OutlookAppointmentBusyStatus)Enum.Parse(enumType, arguments.GetValue(0).ToString());

                if ((!Enum.IsDefined(enumType, busyStatus)) || (busyStatus == OutlookAppointmentBusyStatus.None))
                    return;
                
                OutlookSidebarSettings.BusyStatus.Value = busyStatus;
                result = true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Writes each key/value pair from a JSON object into the subscription manager's state
        /// store, returning true once all pairs are written.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "WriteStates")]
        public void JavaScript_ChronosWriteState(Array arguments, out object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosWriteStates' - States '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = false;

            try
            {
                if (arguments.Length == 0)
                    return;

                var stateSet = JsonConvert.DeserializeObject<Dictionary<string, string>>(arguments.GetValue(0).ToString());
                // An empty JSON object gives false without touching the manager.
                if (stateSet.Count == 0)
                    return;

                using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                {
                    lock (subscriptionManager)
                    {
                        // States must load successfully before any write; a failed load returns
                        // with result false. This method does not call SaveStates; that is a
                        // separate script function.
                        if (!subscriptionManager.TryLoadStates())
                            return;

                        foreach (var kvp in stateSet)
                            subscriptionManager.WriteState(kvp);

                        result = true;
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns stored states as JSON, either for the keys listed in a JSON array or, with no
        /// argument, for null keys passed straight to ReadStates.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "ReadStates")]
        public void JavaScript_ChronosReadStates(Array arguments, out object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosReadStates' - Search '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = null;

            try
            {
                IList<string> stateKeys = null;
                if (arguments.Length > 0)
                    stateKeys = JsonConvert.DeserializeObject<List<string>>(arguments.GetValue(0).ToString());
                
                using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                {
                    lock (subscriptionManager)
                    {
                        // A failed state load leaves result null.
                        if (!subscriptionManager.TryLoadStates())
                            return;

                        result = JsonConvert.SerializeObject(subscriptionManager.ReadStates(stateKeys));
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Deletes the listed state keys after loading the states; result is the value DeleteStates
        /// returns.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "DeleteStates")]
        public void JavaScript_ChronosDeleteStates(Array arguments, out object result)
        {
            TPLogger.Debug(
                "Executing function 'JavaScript_ChronosDeleteStates' - Search '" +
                (arguments.Length >= 1 ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            result = false;

            try
            {
                if (arguments.Length == 0)
                    return;

                var stateKeys = JsonConvert.DeserializeObject<List<string>>(arguments.GetValue(0).ToString());
                // A missing or empty key list gives false before the manager is fetched.
                if ((stateKeys == null) || (stateKeys.Count == 0))
                    return;

                using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                {
                    lock (subscriptionManager)
                    {
                        if (!subscriptionManager.TryLoadStates())
                            return;

                        result = subscriptionManager.DeleteStates(stateKeys);
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Persists the state store and returns the value SaveStates reports.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "SaveStates")]
        public void JavaScript_ChronosSaveStates(Array arguments, out object result)
        {
            TPLogger.Debug("Executing function 'JavaScript_ChronosSaveStates'");

            result = false;

            try
            {
                using (SubscriptionManager subscriptionManager = ChronosFactory.FetchSubscriptionManager())
                {
                    lock (subscriptionManager)
                    {
                        result = subscriptionManager.SaveStates();
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Sets which sidebar events the link forwards, from an integer mask sent as a string.
        /// </summary>
        [HtmlReportJavaScriptFunctionAttribute(SubNameSpace = "Chronos", ScriptName = "HookEvents")]
        public void JavaScript_ChronosHookEvents(Array arguments, ref object result)
        {
            // The log shows "Missing" whenever there is no link or the argument count is not one,
            // matching the cases the body ignores.
            TPLogger.Debug(
                "Executing function 'JavaScript_HookEvents' - eventTypes '" +
                (((_link != null) && (arguments.Length == 1)) ? arguments.GetValue(0).ToString() : "Missing") + "'"
                );

            try
            {
                if ((_link == null) || (arguments.Length != 1))
                    return;

                // The integer is cast straight to the flags type, so for example "3" sets bits 1
                // and 2 of the mask. Convert.ToInt32 throws on text that is not a number, which
                // the catch logs.
                SidebarInOutlookEventType eventTypeMask = (SidebarInOutlookEventType)Convert.ToInt32(arguments.GetValue(0).ToString());
                _link.HookedEvents = eventTypeMask;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #region Events

        /// <summary>
        /// NoInlining keeps this method as its own frame, so MethodBase.GetCurrentMethod inside it
        /// returns this method with its HtmlReportJavaScriptEvent attribute rather than a caller it
        /// was inlined into.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HtmlReportJavaScriptEvent(SubNameSpace = "Chronos", ScriptName = "onSubscriptionUpdateStarted")]
        public void OnSubscriptionUpdateStarted(SubscriptionUpdateStartArgs args)
        {
            DateTime processStartUTC = args.ProcessStartTime;
            // The start time is converted to UTC and sent as whole milliseconds since the
            // converter's Epoch. A start two seconds after Epoch becomes 2000, and the cast to
            // long drops any fraction of a millisecond.
            long processStartMilliSec = (long)(processStartUTC.ToUniversalTime() - JsonMilliSecDateTimeConverter.Epoch).TotalMilliseconds;

            // The event arguments go out in this order: start milliseconds, subscription id,
            // operation.
            FireEvent(MethodBase.GetCurrentMethod(), processStartMilliSec, args.SubscriptionId, args.Operation);
        }

        /// <summary>
        /// NoInlining serves the same purpose as for onSubscriptionUpdateStarted: GetCurrentMethod
        /// must resolve to this method and its event attribute.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HtmlReportJavaScriptEvent(SubNameSpace = "Chronos", ScriptName = "onSubscriptionUpdateCompleted")]
        public void OnSubscriptionUpdateCompleted(SubscriptionUpdateCompleteArgs args)
        {
            DateTime processStartUTC = args.ProcessStartTime;
            long processStartMilliSec = (long)(processStartUTC.ToUniversalTime() - JsonMilliSecDateTimeConverter.Epoch).TotalMilliseconds;
            // SuccessRecord is a tuple of completion flag, save attempt count and save count,
            // unpacked here in that order.
            var successData = args.SuccessRecord;
            bool didComplete = successData.Item1;
            int saveAttemptCount = successData.Item2;
            int saveCount = successData.Item3;

            // The event arguments go out in this order: start milliseconds, subscription id,
            // completed flag, save attempts, saves.
            FireEvent(MethodBase.GetCurrentMethod(), processStartMilliSec, args.SubscriptionId, didComplete, saveAttemptCount, saveCount);
        }

        /// <summary>
        /// Tells the page that the trigger changed, without a payload; the script reads the new
        /// trigger through GetTrigger.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HtmlReportJavaScriptEvent(SubNameSpace = "Chronos", ScriptName = "onTriggerUpdated")]
        public void OnTriggerUpdated(EventArgs args)
        {
            FireEvent(MethodBase.GetCurrentMethod());
        }

        /// <summary>
        /// Adapts the sender/args handler signature to OnSubscriptionUpdateStarted, so the script
        /// event is raised from the attributed method.
        /// </summary>
        private void SyncService_SubscriptionUpdateStarted(object sender, SubscriptionUpdateStartArgs args)
        {
            OnSubscriptionUpdateStarted(args);
        }

        /// <summary>
        /// Adapts the sender/args handler signature to OnSubscriptionUpdateCompleted, so the script
        /// event is raised from the attributed method.
        /// </summary>
        private void SyncService_SubscriptionUpdateCompleted(object sender, SubscriptionUpdateCompleteArgs args)
        {
            OnSubscriptionUpdateCompleted(args);
        }

        #endregion Events
    }
}
