/*
 * Wraps calls into the =FDS Live XLL. XllInfo asks Excel to run FDS_GET_XLL_VER and caches the
 * answer. The prefetch and deactivation helpers post LEO.Macro COI events only when that answer is
 * LEO. A prefetch returns row and column counts, optionally with the data, and a one-row shape
 * with several columns is turned into a column. A static dictionary guarded by a lock records when
 * each identifier and code pair was last requested without cache, so a repeat within ten minutes
 * asks the XLL to use its cache.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib.Excel
{
    /// <summary>
    /// Interfaces with the =FDS Live XLL
    /// </summary>
    public class FdsXlInterface
    {
        /// <summary>
        /// The cached state is static, so one successful version lookup serves the whole process.
        /// </summary>
        public static class XllInfo
        {
            // ReSharper disable MemberHidesStaticFromOuterClass
            private static bool _isInitialized;
            /// <summary>
            /// Null until Initialize runs. After that it holds the XLL's string, or UNKNOWN when
            /// Run returned nothing or threw.
            /// </summary>
            private static string _version;
            // ReSharper restore MemberHidesStaticFromOuterClass
            private const string Leo = "LEO";
            private const string Unknown = "UNKNOWN";

            public static string Version
            {
                get
                {
                    Initialize();
                    return _version;
                }
            }

            /// <summary>
            /// Both this property and IsDisabled read Version and so trigger the lookup if it has
            /// not yet succeeded.
            /// </summary>
            public static bool IsLeo
            {
                get { return Version == Leo; }
            }

            /// <summary>
            /// A version that is neither LEO nor UNKNOWN makes both IsLeo and IsDisabled false and
            /// is logged once.
            /// </summary>
            public static bool IsDisabled
            {
                get { return Version == Unknown; }
            }

            /// <summary>
            /// _isInitialized is set only after Run returns. When Run throws, _version becomes
            /// UNKNOWN but the next access tries again.
            /// </summary>
            private static void Initialize()
            {
                try
                {
                    if (_isInitialized)
                        return;
                    _version = Globals.ExcelApplication.Run("FDS_GET_XLL_VER") as string;
                    if (string.IsNullOrEmpty(_version))
                        _version = Unknown;
                    _isInitialized = true;
                    if (!(IsLeo || IsDisabled))
                        TPLogger.Error($"Unrecognized XLL version string: {Version}");
                }
                catch (Exception) { _version = Unknown; }
            }
        }

        /// <summary>
        /// Starts the helper executable from the program directory with the /reenable=excel
        /// argument and does not wait for it to finish.
        /// </summary>
        public static void ReEnableXll()
        {
            Process.Start(Path.Combine(FileLocations.ProgramDir, "ZalleVia.exe"), "/reenable=excel");
        }

        /// <summary>
        /// Works like the data overload but discards the data and lets UseCache decide the cache
        /// flag.
        /// </summary>
        public static bool TryPrefetchResult(string identifier, string code, out int preFetchRows, out int preFetchCols)
        {
            object data = null;
            return TryPrefetchResultImpl(identifier, code, out preFetchRows, out preFetchCols, ref data, false);
        }

        public static bool TryPrefetchResult(string identifier, string code, out int preFetchRows, out int preFetchCols, out object data)
        {
            data = null;
            return TryPrefetchResultImpl(identifier, code, out preFetchRows, out preFetchCols, ref data, true);
        }

        /// <summary>
        /// Always asks the XLL to use its cache and skips UseCache, so it does not update the
        /// ten-minute record.
        /// </summary>
        public static bool PullIntoCache(string identifier, string code)
        {
            int rows, cols;
            object data = null;
            return TryPrefetchResultImpl(identifier, code, out rows, out cols, ref data, false, true);
        }

        /// <summary>
        /// Calling UseCache here both decides the flag and records the request time.
        /// </summary>
        private static bool TryPrefetchResultImpl(string identifier, string code, out int preFetchRows, out int preFetchCols, ref object data, bool fetchData)
        {
            var useCache = UseCache(identifier, code);

            return TryPrefetchResultImpl(identifier, code, out preFetchRows, out preFetchCols, ref data, fetchData, useCache);

        }

        /// <summary>
        /// Returns true whenever no exception occurs, even when the XLL is not LEO or RESULT is
        /// false. In those cases the caller gets 0 rows and 0 columns.
        /// </summary>
        private static bool TryPrefetchResultImpl(string identifier, string code, out int preFetchRows, out int preFetchCols, ref object data, bool fetchData, bool useCache)
        {
            try
            {
                var rows = 0;
                var cols = 0;

                if (XllInfo.IsLeo)
                {
                    var macroEvent = new CoiEventImplClass() as ICoiEvent;
                    if (macroEvent != null)
                    {
                        macroEvent.ActionID = "LEO.Macro";
                        macroEvent.SetProperty("NAME", "PREFETCH");
                        macroEvent.SetProperty("SYMBOL", identifier);
                        macroEvent.SetProperty("REQUEST", code);
                        macroEvent.SetProperty("USECACHE", useCache);
                        Globals.CoiDirector.PostCoiEvent(macroEvent);
                        // The answers are read from the event after the post. A RESULT, ROWS or
                        // COLS of the wrong type throws and ends in the catch.
                        if ((bool)macroEvent.GetProperty("RESULT"))
                        {
                            rows = (int)macroEvent.GetProperty("ROWS");
                            cols = (int)macroEvent.GetProperty("COLS");
                            if (fetchData)
                            {
                                data = macroEvent.GetProperty("DATA");
                            }
                        }
                    }
                }

                // Example: 1 row by 3 columns becomes 3 rows by 1 column. A 1 by 1 result is left
                // as is.
                if (rows == 1 && cols > 1)
                {   // For some things like =FDS("123", "InfoType"), =FDS thinks there are 2 columns and 1 row,
                    // but it gets repeated down, because the result is a column.
                    // This also requires ignoring it in FPV Loader.
                    var t = rows;
                    rows = cols;
                    cols = t;
                }

                preFetchRows = rows;
                preFetchCols = cols;

                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error($"Error fetching =FDS result for {identifier}, {code}", ex);
            }

            // Reached only after an exception.
            preFetchRows = 0;
            preFetchCols = 0;
            return false;
        }

        /// <summary>
        /// On every false return both outputs stay null. On success either output can still be null
        /// if the event held a non-string value.
        /// </summary>
        public static bool GetDeactivationInfo(string location, out string originalValue, out string formula)
        {
            originalValue = null;
            formula = null;
            try
            {
                if (!XllInfo.IsLeo)
                {
                    return false;
                }

                var macroEvent = new CoiEventImplClass() as ICoiEvent;
                if (macroEvent != null)
                {
                    macroEvent.ActionID = "LEO.Macro";
                    macroEvent.SetProperty("NAME", "GET_DEACTIVATION_INFO");
                    macroEvent.SetProperty("LOCATION", location);
                    Globals.CoiDirector.PostCoiEvent(macroEvent);
                    if ((bool)macroEvent.GetProperty("RESULT"))
                    {
                        formula = macroEvent.GetProperty("FORMULA") as string;
                        originalValue = macroEvent.GetProperty("ORIGINAL_VALUE") as string;
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error($"Error fetching deactivation info", ex);
            }

            return false;
        }

        private static readonly object SyncRootCache = new object();

        private static Dictionary<string, DateTime> _cachedEntries;

        /// <summary>
        /// Returns true when the same identifier and code were recorded less than ten minutes ago.
        /// Otherwise it records the current time and returns false. A true result does not refresh
        /// the time, so the window runs from the last miss. Example: a miss at minute 0, a hit at
        /// minute 5, then a miss at minute 11 that starts a new window.
        /// </summary>
        private static bool UseCache(string identifier, string code)
        {
            lock (SyncRootCache)
            {
                if (_cachedEntries == null)
                {
                    _cachedEntries = new Dictionary<string, DateTime>();
                }

                var key = GenerateKey(identifier, code);

                if (_cachedEntries.ContainsKey(key))
                {
                    var previous = DateTime.Now - _cachedEntries[key];
                    if (previous < TimeSpan.FromMinutes(10))
                    {
                        TPLogger.Debug($"{previous.TotalMinutes:0.0} min - {key}");
                        return true;
                    }
                }
                _cachedEntries[key] = DateTime.Now;
                TPLogger.Debug("Skipping =FDS cache for " + key);
                return false;
            }
        }

        /// <summary>
        /// Keys are collected first and removed afterwards because a Dictionary cannot be changed
        /// while its keys are being enumerated. Matching uses the same separator as GenerateKey.
        /// </summary>
        public static void ClearCacheForIdentifier(string identifier)
        {

            lock (SyncRootCache)
            {
                if (_cachedEntries == null) return;

                var idIndexBase = identifier + "~^~";
                var itemsToRemove = new List<string>();

                foreach (var key in _cachedEntries.Keys)
                {
                    if (key.StartsWith(idIndexBase))
                        itemsToRemove.Add(key);
                }

                foreach (var itemToRemove in itemsToRemove)
                {
                    _cachedEntries.Remove(itemToRemove);
                }
            }
        }

        /// <summary>
        /// The separator joins the identifier and the FQL so that ClearCacheForIdentifier can find
        /// entries by prefix.
        /// </summary>
        private static string GenerateKey(string id, string fql)
        {
            return id + "~^~" + fql;
        }
    }
}
