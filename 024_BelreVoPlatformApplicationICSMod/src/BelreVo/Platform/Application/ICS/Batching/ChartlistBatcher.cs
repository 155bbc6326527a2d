/*
 * Runs a page-by-page batch over a list of chart files and tickers: for each page it asks the
 * chart updater to refresh one chart at a time, raises DoBatchActionAsync for every refreshed
 * chart, and reports the page when its slots are used up or nothing is left to visit. Control
 * cycles through three steps: RequestChart starts an update, OnUpdateChartCompleted advances the
 * file and ticker indexes and raises the batch action, and a call to BatchActionCompleted uses up
 * a slot and requests the next chart. The layout's GroupBy setting picks the visiting order: every
 * file for one ticker before the next ticker, or every ticker for one file before the next file.
 * Files the updater flags as tickerless are removed from the list and counted separately, and the
 * page count is recomputed once the file index reaches the end. Callers construct the batcher,
 * subscribe to its events, then call GeneratePageContentAsync for each page.
 */
using BelreVo.Platform.Application.ICS.IO;
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Linq;
using ICS_General = BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Batching
{
    //-------------------------------------------------------------------------

    /// <summary>
    /// Handles the behavior for making PDF batches.
    /// </summary>
    public class ChartlistBatcher
    {
        #region Private Properties --------------------------------------------

        /// <summary>
        /// Files still to visit; tickerless entries are removed as they are found, so Count shrinks
        /// during the run and later entries shift down one index.
        /// </summary>
        private List<FilePathInfo> ChartGuiFilePaths { get; set; }

        /// <summary>
        /// Slot state of the page being built; it is null until GeneratePageContentAsync first
        /// runs.
        /// </summary>
        private PageState CurrentPageState { get; set; }
        /// <summary>
        /// Performs the chart refresh; its UpdateChartCompleted event is the only place where the
        /// indexes below are advanced.
        /// </summary>
        private ICS_General.IUpdateChart ChartUpdater { get; set; }

        /// <summary>
        /// Position in BatchOptions.Tickers; it may sit past the end, where GetCurrentTicker yields
        /// an empty string.
        /// </summary>
        private int CurrentTickerIndex { get; set; }

        /// <summary>
        /// Position in ChartGuiFilePaths; reaching Count means the current pass over the files is
        /// done.
        /// </summary>
        private int CurrentChartFileIndex { get; set; }

        /// <summary>
        /// Files found tickerless and removed from the list; each adds one chart to the total,
        /// whatever the number of tickers.
        /// </summary>
        private int TickerlessChartCount { get; set; }

        /// <summary>
        /// Set when the file index reaches the end of the list and never cleared, so it also stops
        /// all further GroupByChart requests.
        /// </summary>
        private bool VisitedAllCharts { get; set; }

        #endregion

        #region Public Properties ---------------------------------------------

        /// <summary>
        /// Gets the batch options.
        /// </summary>
        public BatchOptions BatchOptions { get; private set; }

        /// <summary>
        /// Gets a value indicating whether the page count is valid.
        /// </summary>
        public bool IsPageCountValid
        {
            get
            {
                // Tickerless files are only found while the files are visited, and they change the
                // total, so the count is treated as valid only after that point.
                return VisitedAllCharts;
            }
        }

        /// <summary>
        /// Gets a value indicating whether all of the pages were generated.
        /// </summary>
        public bool IsJobCompleted
        {
            get
            {
                // Both checks are needed because PageCount can still be recomputed until the pass
                // over the files has finished.
                return IsPageCountValid &&
                    GeneratedPageCount >= PageCount;
            }
        }

        /// <summary>
        /// Gets the page count.
        /// </summary>
        public int PageCount { get; private set; }

        /// <summary>
        /// Gets the number of pages that have been generated.
        /// </summary>
        public int GeneratedPageCount { get; private set; }

        #endregion

        #region Events --------------------------------------------------------

        /// <summary>
        /// Fired when the BatchActionAsync should be invoked.
        /// </summary>
        public event DoBatchActionAsyncHandler DoBatchActionAsync;

        /// <summary>
        /// Fired when the page count has been updated.
        /// </summary>
        public event PageCountUpdatedHandler PageCountUpdated;

        /// <summary>
        /// Fired when GeneratePageContentAsync is complete.
        /// </summary>
        public event GeneratePageContentCompletedHandler GeneratePageContentCompleted;

        #endregion

        #region Public Methods ------------------------------------------------

        /// <summary>
        /// Initializes a new instance of the <see cref="ChartlistBatcher"/>
        /// class.
        /// </summary>
        public ChartlistBatcher(
            BatchOptions batchOptions,
            IEnumerable<FilePathInfo> chartGuiFilePaths,
            ICS_General.IUpdateChart chartUpdater)
        {
            ChartUpdater = chartUpdater;
            BatchOptions = batchOptions;
            // Copied into a private list, which RemoveAt later shrinks without touching the
            // caller's sequence.
            ChartGuiFilePaths = new List<FilePathInfo>(chartGuiFilePaths);
            // Runs from the constructor, so the PageCountUpdated event raised here has no
            // subscriber yet; the first value is only available through PageCount.
            Init();
        }

        /// <summary>
        /// Callback for when the DoBatchActionAsync has finished, regardless
        /// of whether IT finished successfully or not.
        /// </summary>
        public void BatchActionCompleted(BatchActionCompletedEventArgs e)
        {
            // One slot is used up for the chart just handled, and PageState clamps the count at
            // zero. The next request either starts another chart or, with no slot or file left,
            // reports the page.
            --CurrentPageState.ChartCount;

            InitChartRequest();
        }

        #endregion

        #region Private Methods -----------------------------------------------

        private void Init()
        {
            // Every chart update, for any page, returns through OnUpdateChartCompleted.
            ChartUpdater.UpdateChartCompleted += OnUpdateChartCompleted;
            UpdatePageCount();
        }

        #region -- Page Count Updating Methods --

        private void UpdatePageCount()
        {
            int tickerlessChartCount = TickerlessChartCount;
            int chartCount = ChartGuiFilePaths.Count;
            // With no tickers each file is still rendered once with an empty ticker, so the
            // multiplier is 1.
            int tickerCount = BatchOptions.Tickers.Any() ?
                BatchOptions.Tickers.Count() : 1;
            int chartsPerPage = BatchOptions.PageLayout.ChartsPerPage;
            // Tickerless files count once rather than once per ticker. Example: 5 files and 3
            // tickers give 15; if one file proves tickerless, 4 * 3 + 1 = 13.
            int totalPossibleCharts = (chartCount * tickerCount) + tickerlessChartCount;

            int pageCount = totalPossibleCharts / chartsPerPage;
            int restPageCount = totalPossibleCharts % chartsPerPage;
            // Rounds up: 15 charts at 4 per page give 3 full pages with 3 left over, so 4 pages;
            // 16 charts give exactly 4.
            PageCount = restPageCount > 0 ? ++pageCount : pageCount;

            PageCountUpdatedEventArgs e = new PageCountUpdatedEventArgs(PageCount, IsPageCountValid);

            OnPageCountUpdated(e);
        }

        #endregion

        #region -- Page Creation Methods --

        public void GeneratePageContentAsync()
        {
            // Page numbers are 1-based and follow the count of pages already reported; each page
            // starts with one slot per chart in the layout.
            CurrentPageState = new PageState(GeneratedPageCount + 1, BatchOptions.PageLayout.ChartsPerPage);
            InitChartRequest();
        }

        private void InitChartRequest()
        {
            // False means no update was started, so no callback will arrive and the page must be
            // reported here.
            bool success = RequestChart();

            if (!success)
            {
                OnRequestChartCompleted();
            }
        }

        private bool RequestChart()
        {
            if (CurrentPageState.ChartCount <= 0)
            {
                return false;
            }

            // Empty from the start, or every file was removed as tickerless.
            if (ChartGuiFilePaths.Count <= 0)
            {
                return false;
            }

            switch (BatchOptions.PageLayout.GroupBy)
            {
                case PageLayoutInfo.GroupByType.Ticker:
                    return RequestChartGroupByTicker();
                case PageLayoutInfo.GroupByType.Chart:
                    return RequestChartGroupByChart();
                default:
                    // An unknown grouping requests nothing, so the page is reported with all of
                    // its slots unused.
                    return false;
            }
        }

        private void OnRequestChartCompleted()
        {
            int pageNumber = CurrentPageState.PageNumber;
            int pageChartCount = CurrentPageState.ChartCount;

            // PageChartCount carries the slots still unfilled: 0 for a full page, more when the
            // charts ran out first.
            GeneratePageContentCompletedEventArgs e = new GeneratePageContentCompletedEventArgs(pageNumber, pageChartCount);
            // Zeroed after the event args are built, so the reported value is kept while any later
            // request on this page finds no slot and starts no chart.
            if (VisitedAllCharts)
            {
                CurrentPageState.ChartCount = 0;
            }

            OnGeneratePageCompleted(e);
        }

        #endregion

        #region -- Chart Request Handlers --

        private string GetCurrentTicker()
        {
            // Past the end of the list, or with no tickers, ElementAtOrDefault gives null, which
            // becomes an empty string.
            return BatchOptions.Tickers.ElementAtOrDefault(CurrentTickerIndex) ?? string.Empty;
        }

        private bool RequestChartGroupByTicker()
        {
            // Stops only when the ticker index is past the end and the files have been fully
            // visited; with no tickers the first check always holds, so each file is updated once
            // with an empty ticker.
            bool isTickerNotVisitedAll = CurrentTickerIndex < BatchOptions.Tickers.Count();
            if (!isTickerNotVisitedAll && VisitedAllCharts)
            {
                return false;
            }

            string ticker = GetCurrentTicker();

            // Wrap around to the first chart file once past the end
            if (CurrentChartFileIndex >= ChartGuiFilePaths.Count)
            {
                CurrentChartFileIndex = 0;
            }
            var chartGuiFilePath = ChartGuiFilePaths[CurrentChartFileIndex];
            ChartUpdater.UpdateChartAsync(chartGuiFilePath, ticker);
            return true;
        }

        private bool RequestChartGroupByChart()
        {
            // Here the file index is the outer loop, so once it reaches the end every file and
            // ticker pair has been requested.
            if (VisitedAllCharts)
            {
                return false;
            }

            // The ticker index is the inner loop and wraps to the first ticker after the
            // completion handler has moved to the next file; with no tickers it is reset to 0 each
            // time.
            if (CurrentTickerIndex >= BatchOptions.Tickers.Count())
            {
                CurrentTickerIndex = 0;
            }

            string ticker = GetCurrentTicker();
            var chartGuiFilePath = ChartGuiFilePaths[CurrentChartFileIndex];
            ChartUpdater.UpdateChartAsync(chartGuiFilePath, ticker);
            return true;
        }

        #endregion

        #region -- Chart Request Success Handlers --

        private void OnUpdateChartGroupByTickerCompleted(ICS_General.UpdateChartCompletedEventArgs evt)
        {
            // A tickerless file was removed, so the next file already sits at this index and must
            // not be skipped.
            if (!evt.IsChartTickerless)
            {
                ++CurrentChartFileIndex;
            }

            // Every file was done for this ticker; the file index stays past the end until
            // RequestChartGroupByTicker wraps it to 0. Example: files 1, 2 with tickers A, B run
            // A/1, A/2, B/1, B/2.
            if (CurrentChartFileIndex >= ChartGuiFilePaths.Count)
            {
                ++CurrentTickerIndex;
            }
        }

        private void OnUpdateChartGroupByChartCompleted(ICS_General.UpdateChartCompletedEventArgs evt)
        {
            // The tickerless file was removed and its successor took its index, so the ticker
            // index is not advanced.
            if (evt.IsChartTickerless)
            {
                return;
            }

            ++CurrentTickerIndex;

            // Every ticker was used for this file, so move to the next file. Example: files 1, 2
            // with tickers A, B run 1/A, 1/B, 2/A, 2/B.
            if (CurrentTickerIndex >= BatchOptions.Tickers.Count())
            {
                ++CurrentChartFileIndex;
            }
        }

        private void OnUpdateChartCompleted(object sender, ICS_General.UpdateChartCompletedEventArgs e)
        {
            // A failed update ends the page with the error: no slot is used, no batch action is
            // raised, yet it still counts as a generated page.
            if (e.Error != null)
            {
                OnGeneratePageCompleted(new GeneratePageContentCompletedEventArgs(e.Error));
                return;
            }

            // No free slot is left, so the page is reported instead of raising a batch action.
            if (CurrentPageState.ChartCount <= 0)
            {
                OnRequestChartCompleted();
                return;
            }

            // Built before any removal or index change, so the arguments name the file and ticker
            // that were just updated.
            FilePathInfo currentChartGuiFilePath = ChartGuiFilePaths.ElementAtOrDefault(CurrentChartFileIndex);
            DoBatchActionAsyncEventArgs evt = new DoBatchActionAsyncEventArgs(GetCurrentTicker(), currentChartGuiFilePath);
            if (e.IsChartTickerless)
            {
                // The index is past the end, so there is no entry to remove and the page is
                // reported.
                if (CurrentChartFileIndex >= ChartGuiFilePaths.Count)
                {
                    OnRequestChartCompleted();
                    return;
                }

                // The tickerless file leaves the list and is counted apart; the batch action below
                // still runs for it and uses a slot.
                ChartGuiFilePaths.RemoveAt(CurrentChartFileIndex);
                ++TickerlessChartCount;
            }

            // Any other GroupBy value leaves both indexes unchanged.
            switch (BatchOptions.PageLayout.GroupBy)
            {
                case PageLayoutInfo.GroupByType.Ticker:
                    OnUpdateChartGroupByTickerCompleted(e);
                    break;
                case PageLayoutInfo.GroupByType.Chart:
                    OnUpdateChartGroupByChartCompleted(e);
                    break;
            }

            // Checked after every update, so while the index sits at the end the count is
            // recomputed and PageCountUpdated can fire more than once.
            if (CurrentChartFileIndex >= ChartGuiFilePaths.Count)
            {
                VisitedAllCharts = true;
                UpdatePageCount();
            }

            OnDoBatchActionAsync(evt);
        }

        #endregion

        #region -- Dispatch Event Methods --

        private void OnDoBatchActionAsync(DoBatchActionAsyncEventArgs e)
        {
            // a) Some test actions don't hook onto DoBatchActionAsync
            // b) Some actions are not awaitable
            //
            // This makes charts complete without waiting for DoBatchActionAsync
            if (DoBatchActionAsync == null)
            {
                BatchActionCompletedEventArgs e1 = new BatchActionCompletedEventArgs(true);
                BatchActionCompleted(e1);
                return;
            }

            // Nothing in this class moves the page forward after this call; the next chart is
            // requested only when BatchActionCompleted is called.
            DoBatchActionAsync(this, e);
        }

        private void OnPageCountUpdated(PageCountUpdatedEventArgs e)
        {
            if (PageCountUpdated == null)
            {
                return;
            }

            if (e == null)
            {
                return;
            }

            PageCountUpdated(this, e);
        }

        private void OnGeneratePageCompleted(GeneratePageContentCompletedEventArgs e)
        {
            // Counted before the null check and for error results too, so every report moves
            // GeneratedPageCount and the next page number forward.
            GeneratedPageCount++;

            if (e == null)
            {
                return;
            }

            if (GeneratePageContentCompleted != null)
            {
                GeneratePageContentCompleted(this, e);
            }
        }

        #endregion

        #endregion

        #region PageState

        /// <summary>
        /// Tracks one page: its 1-based number and how many chart slots remain unfilled.
        /// </summary>
        private class PageState
        {
            private int _chartCount;

            public int PageNumber { get; private set; }

            public int ChartCount
            {
                get
                {
                    return _chartCount;
                }
                set
                {
                    // Clamped so repeated decrements stop at 0 and a negative layout value starts
                    // an empty page.
                    _chartCount = Math.Max(0, value);
                }
            }

            public PageState(int pageNumber, int chartsPerPage)
            {
                PageNumber = pageNumber;
                ChartCount = chartsPerPage;
            }
        }

        #endregion
    }

    //-------------------------------------------------------------------------

    #region Event Args Classes

    public class DoBatchActionAsyncEventArgs : EventArgs
    {
        #region Public Methods -------------------------------------------------

        public string Ticker { get; private set; }

        public FilePathInfo ChartGuiFilePath { get; private set; }

        /// <summary>
        /// Initializes a new instance of the 
        /// <see cref="DoBatchActionAsyncEventArgs"/> class.
        /// </summary>
        /// <param name="ticker">The ticker of the chart.</param>
        /// <param name="chartGuiFilePath">The Chart GUI file.</param>
        public DoBatchActionAsyncEventArgs(
            string ticker,
            FilePathInfo chartGuiFilePath)
        {
            // A null ticker is stored as an empty string, so handlers never see null here.
            Ticker = ticker ?? string.Empty;
            this.ChartGuiFilePath = chartGuiFilePath;
        }
        #endregion
    }

    public class PageCountUpdatedEventArgs : EventArgs
    {
        #region Public Properties ---------------------------------------------
        /// <summary>
        /// Gets the page count.
        /// </summary>
        public int PageCount { get; private set; }

        /// <summary>
        /// Gets a value indicating whether the page count is valid.
        /// </summary>
        public bool IsPageCountValid { get; private set; }
        #endregion

        #region Public Methods ------------------------------------------------
        public PageCountUpdatedEventArgs(
            int pageCount,
            bool isPageCountValid)
        {
            PageCount = pageCount;
            IsPageCountValid = isPageCountValid;
        }
        #endregion
    }

    /// <summary>
    /// Page result; through AsyncCompletedEventArgs it carries either a page number with its
    /// unfilled slot count, or an error.
    /// </summary>
    public class GeneratePageContentCompletedEventArgs
        : AsyncCompletedEventArgs
    {
        #region Public Properties ---------------------------------------------

        /// <summary>
        /// Gets the current page number.
        /// </summary>
        public int PageNumber { get; private set; }

        /// <summary>
        /// Gets the chart count of a page.
        /// </summary>
        public int PageChartCount { get; private set; }

        #endregion

        #region Public Methods ------------------------------------------------

        public GeneratePageContentCompletedEventArgs(
            int pageNumber,
            int pageChartCount)
            : base(null, false, null)
        {
            PageNumber = pageNumber;
            PageChartCount = pageChartCount;
        }

        /// <summary>
        /// Error result: PageNumber and PageChartCount stay 0.
        /// </summary>
        public GeneratePageContentCompletedEventArgs(Exception error)
            : base(error, false, null)
        {
        }

        #endregion
    }

    /// <summary>
    /// Result of one batch action, carrying an error or a cancelled flag through
    /// AsyncCompletedEventArgs.
    /// </summary>
    public class BatchActionCompletedEventArgs : AsyncCompletedEventArgs
    {
        #region Public Methods ------------------------------------------------

        public BatchActionCompletedEventArgs(Exception error)
            : base(error, false, null)
        {
        }

        public BatchActionCompletedEventArgs(bool cancelled)
            : base(null, cancelled, null)
        {
        }

        #endregion
    }

    #endregion
}
