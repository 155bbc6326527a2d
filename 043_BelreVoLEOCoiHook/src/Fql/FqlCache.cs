/*
 * Keeps a result cache per workbook and decides, for each lookup, whether to answer from the
 * cache, queue a fetch or wait for one. WorkbookCache maps QueryKey to a value, and separately to
 * any hyperlink, filling both from fetcher responses. WorkbookCacheCollection creates one
 * WorkbookCache per workbook on first request, seeds it from the workbook's stored cache, gives it
 * a new fetcher, and writes or drops it on demand. CacheManager forwards to the collection and
 * holds the active workbook's cache once LoadActiveCache has run.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using BelreVo.LEO.CoiHook.Fql;
using Excel = Microsoft.Office.Interop.Excel;
using Microsoft.Office.Interop.Excel;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using System.Windows.Controls;

namespace BelreVo.LEO.CoiHook.Fql
{
    class WorkbookCache
    {

        public enum GetMode
        {
            [Description("Only check to see if the value is cached")]
            CacheOnly,
            [Description("Return whatever the current cached value is, but queue an external update")]
            QueueUpdate,
            [Description("Return the latest cached value, waiting for an external update if one is pending")]
            Latest
        }

        /// <summary>
        /// Keyed by FdsFormula.QueryKey; values are fetched results, Constants.ErrNum for failed
        /// fetches, or whatever AddResult is given.
        /// </summary>
        private readonly Dictionary<string, object> _cache;
        private readonly IFdsFql _fetcher;
        /// <summary>
        /// Hyperlinks live only in memory: WriteToCache persists _cache but not this map.
        /// </summary>
        private readonly Dictionary<string, object> _links = new Dictionary<string, object>();

        public WorkbookCache(IFdsFql fetcher)
        {
            _cache = new Dictionary<string, object>();
            _fetcher = fetcher;
        }

        public WorkbookCache(Workbook wb, LeoExcelApp excel, IFdsFql fetcher)
        {
            _links = new Dictionary<string, object>();
            // When ReadCache returns null, the cache starts empty.
            _cache = excel.ReadCache(wb) ?? new Dictionary<string, object>();
            _fetcher = fetcher;
        }

        public IFdsFql GetFetcher()
        {
            return _fetcher;
        }

        public void WriteToCache(LeoExcelApp excel)
        {
            // This writes to the active workbook, not necessarily the one this cache was loaded
            // from, so it should run while that workbook is active.
            excel.WriteToCache(excel.ActiveWorkbook, _cache);
        }

        // Get the value of a query, or start an async request if necessary
        public bool TryGetResult(FdsFormula fdsQuery, GetMode mode, out object result)
        {
            // For a key that is not cached: CacheOnly returns false, and QueueUpdate queues and
            // returns false. Latest returns false after queueing, unless the fetcher already has
            // the key pending; then it blocks in FetchAsync and returns true with the result or
            // ErrNum.
            switch (mode)
            {
                case GetMode.CacheOnly:
                    {
                        return _cache.TryGetValue(fdsQuery.QueryKey, out result);
                    }
                case GetMode.QueueUpdate:
                    {
                        // Queueing happens even when the key is already cached, so the cached
                        // value is returned now and refreshed later.
                        _fetcher.QueueAsync(fdsQuery);
                        return _cache.TryGetValue(fdsQuery.QueryKey, out result);
                    }
                case GetMode.Latest:
                    {
                        // A cached value wins even while a fetch for it is pending, so Latest
                        // waits only for keys that have no cached value.
                        if (_cache.TryGetValue(fdsQuery.QueryKey, out result)) { return true; }
                        if (_fetcher.IsPending(fdsQuery))
                        {
                            var response = _fetcher.FetchAsync(fdsQuery);
                            result = ProcessFqlResponse(response, fdsQuery);
                            return true;
                        }
                        else
                        {
                            _fetcher.QueueAsync(fdsQuery);
                            return false;
                        }
                    }
                default:
                    throw new ArgumentException();
            }
        }

        public bool TryGetHyperlink(FdsFormula fdsQuery, out object hyperlink)
        {
            return _links.TryGetValue(fdsQuery.QueryKey, out hyperlink);
        }

        // Execute FDS query and return result
        public object GetResult(FdsFormula fdsQuery)
        {
            // Blocks until the fetcher answers, and always stores the outcome in the cache.
            var response = _fetcher.FetchSync(fdsQuery);
            return ProcessFqlResponse(response, fdsQuery);
        }

        /// <summary>
        /// An error response is stored and returned as Constants.ErrNum, so errors are cached like
        /// values and later CacheOnly lookups see ErrNum rather than a miss.
        /// </summary>
        private object ProcessFqlResponse(IFqlResponse response, FdsFormula fdsQuery)
        {
            // Set result
            var result = response.IsError ? Constants.ErrNum : response.Result;

            // Update cache
            _cache[fdsQuery.QueryKey] = result;

            // Only a non-null hyperlink overwrites, so a later response without one leaves the
            // earlier link for that key in place.
            if (response.Hyperlink != null)
            {
                _links[fdsQuery.QueryKey] = response.Hyperlink;
            }

            return result;
        }

        public void RemoveResults(IEnumerable<FdsFormula> formulas)
        {
            foreach (var item in formulas)
            {
                // Hyperlinks for removed formulas stay in _links until ClearHyperlinks runs.
                _cache.Remove(item.QueryKey);
            }
        }

        public void AddResult(FdsFormula fdsQuery, object result)
        {
            _cache[fdsQuery.QueryKey] = result;
        }

        public void Clear()
        {
            // Only values are cleared here; hyperlinks need ClearHyperlinks.
            _cache.Clear();
        }

        public void ClearHyperlinks()
        {
            _links.Clear();
        }

    }

    partial class WorkbookCacheCollection
    {
        /// <summary>
        /// One cache per workbook, created lazily by GetSavedCacheImpl.
        /// </summary>
        private readonly Dictionary<Workbook, WorkbookCache> _workbookCache;
        private readonly LeoExcelApp _excel;

        public WorkbookCacheCollection(LeoExcelApp app)
        {
            _workbookCache = new Dictionary<Excel.Workbook, WorkbookCache>();
            _excel = app;
        }

        public WorkbookCache GetSavedCache(Excel.Workbook wb)
        {
            return GetSavedCacheImpl(wb, true);
        }

        public bool FlushActiveCache()
        {
            // Flushing writes the cache back only when the workbook has unsaved changes, then
            // drops it from memory. It returns false when the active workbook had no cache loaded.
            return RemoveActiveCache(true);
        }

        public bool DeleteActiveCache()
        {
            try
            {
                // The in-memory cache is dropped without writing, and this call's return value is
                // not used.
                RemoveActiveCache(false);
                // Both branches delete the cache sheet and the XML cache, but the value returned
                // comes from the XML deletion when it is enabled and from the sheet deletion
                // otherwise.
                if (LeoExcelApp.IsXmlCacheEnabled)
                {
                    _excel.DeleteCacheSheet(_excel.ActiveWorkbook);
                    return LeoExcelApp.DeleteXmlCache(_excel.ActiveWorkbook);
                }
                // if we're on excel 2016 (non sse), don't need a sheet cache, but also not worth the effort to remove it
                LeoExcelApp.DeleteXmlCache(_excel.ActiveWorkbook);
                return _excel.DeleteCacheSheet(_excel.ActiveWorkbook);
            }
            catch (Exception e)
            {
                Log.Error("Unable to remove cache", e);
                return false;
            }
        }

        public bool WriteActiveCache()
        {
            // No cache is created here; this returns false when none is loaded for the active
            // workbook.
            var cache = GetSavedCacheImpl(_excel.ActiveWorkbook, false);
            if (cache != null)
            {
                cache.WriteToCache(_excel);
                return true;
            }
            return false;

        }

        public bool ClearActiveCache()
        {
            try
            {
                // After the in-memory cache is dropped, both branches obtain a blank cache sheet,
                // and success means that sheet is non-null.
                RemoveActiveCache(false);
                if (LeoExcelApp.IsXmlCacheEnabled)
                {
                    var check = LeoExcelApp.GetBlankCacheSheet(_excel.ActiveWorkbook);
                    return check != null;
                }

                // if we're on excel 2016 (non sse), need a non-null, empty, cached sheet so FromCache in CoiFunction code doesn't bypass looking at the in-memory cache
                var blankCache = LeoExcelApp.GetBlankCacheSheet(_excel.ActiveWorkbook);
                return blankCache != null;
            }
            catch (Exception e)
            {
                Log.Error("Unable to remove cache", e);
                return false;
            }
        }

        private bool RemoveActiveCache(bool write)
        {
            var activeWorkbook = _excel.ActiveWorkbook;
            if (activeWorkbook != null && _workbookCache.ContainsKey(activeWorkbook))
            {
                var cache = _workbookCache[activeWorkbook];
                // Saved being true means nothing changed since the last save, so no write is
                // needed.
                if (write && !activeWorkbook.Saved)
                {
                    cache.WriteToCache(_excel);
                }
                _workbookCache.Remove(activeWorkbook);
                return true;
            }

            return false;
        }

        private WorkbookCache GetSavedCacheImpl(Excel.Workbook wb, bool createIfMissing)
        {
            WorkbookCache cache;
            if (!_workbookCache.TryGetValue(wb, out cache) && createIfMissing)
            {
                // Each new workbook cache gets its own fetcher, so queued and pending requests are
                // tracked per workbook.
                cache = new WorkbookCache(wb, _excel, CoiHandler.CreateFetcher());
                _workbookCache[wb] = cache;
            }
            return cache;
        }
    }

    partial class CacheManager
    {
        private readonly WorkbookCacheCollection _caches;
        private readonly LeoExcelApp _excel;

        public CacheManager(LeoExcelApp excel)
        {
            _excel = excel;
            _caches = new WorkbookCacheCollection(excel);
        }

        public WorkbookCache ActiveCache
        {
            get; private set;
        }

        public void LoadActiveCache()
        {
            // Picks up whichever workbook is active at call time, creating its cache if needed.
            ActiveCache = _caches.GetSavedCache(_excel.ActiveWorkbook);
        }

        public bool FlushActiveCache()
        {
            return _caches.FlushActiveCache();
        }

        public bool WriteActiveCache()
        {
            return _caches.WriteActiveCache();
        }

        public bool DeleteActiveCache()
        {
            return _caches.DeleteActiveCache();
        }

        public bool ClearActiveCache()
        {
            return _caches.ClearActiveCache();
        }

        public object GetInactiveResult(Workbook inactiveWb, FdsFormula fdsQuery)
        {
            object result;
            // Inactive workbooks are read from their cache only; a miss returns Constants.ErrCalc
            // and queues nothing.
            return _caches.GetSavedCache(inactiveWb).TryGetResult(fdsQuery, WorkbookCache.GetMode.CacheOnly, out result) 
                ? result 
                : Constants.ErrCalc;
        }

        public IFdsFql GetActiveWorkbookFetcher()
        {
            // Creates the active workbook's cache, and with it a fetcher, if none exists yet.
            return _caches.GetSavedCache(_excel.ActiveWorkbook).GetFetcher();
        }

    }
}
