using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Documents.Serialization;
using log4net;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Batching.Exporting;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    /// <summary>
    /// Manages the process of exporting a chart based on a specific export job.
    /// </summary>
    public class ExportJobManager
    {
        /// <summary>
        /// Retrieves or sets the information containing the parameters that describe a set of
        /// configuration settings being used that results in a specific type of export job.
        /// </summary>
        private ExportJobInfo CurrentJob { get; set; }

        /// <summary>
        /// Retrieves or sets the state struct used to track the processing details of a
        /// single page being exported.
        /// </summary>
        /// <remarks>
        /// This is required in order to track the async processing of data and control the
        /// content that will be exported.
        /// </remarks>
        private ExportJobState JobState { get; set; }

        // Cleaner to store it in order to work with it at different points during processing...

        private ISpoolChart Spooler { get; set; }

        private ChartlistBatcher Batcher { get; set; }
        private readonly CancellationToken _token;
        private readonly TickerMetadataCache _cache;

        /// <summary>
        /// Initializes a new instance of the <see cref="ExportJobManager"/> class with the specified jobInfo argument.
        /// </summary>
        /// <param name="jobInfo">Describes the concrete parameters that are applicable for the current export job.</param>
        /// <param name="batcher">An object that can iteratively execute a batch operation until it is completed.</param>
        /// <param name="spooler">An object that wraps an FDSChartXX object, which is able to perform spooling operations.</param>
        /// <param name="token">This can be used to cancel the export job being managed via a cancellation token.</param>
        /// <param name="cache">The cache storing the metadata for tickers.</param>
        /// <exception cref="ArgumentNullException">One or more of the arguments were null.</exception>
        public ExportJobManager(
            ExportJobInfo jobInfo,
            ChartlistBatcher batcher,
            ISpoolChart spooler,
            CancellationToken token,
            TickerMetadataCache cache)
        {
           Contract.Requires(jobInfo != null);
           Contract.Requires(batcher != null);
           Contract.Requires(spooler != null);
           Contract.Requires(cache != null);
           // Runs before anything else so that the layout saved with the job is already forced to
           // one chart per page for per-file formats.
           NormalizeJobInfo(ref jobInfo);

            // Setup the jobInfo.

            CurrentJob = jobInfo;

            // Setup the spooler.

            Spooler = spooler;
            // The handlers are attached here and never detached, so the manager lives as long as
            // the spooler and batcher that hold them.
            Spooler.SpoolChartCompleted += OnSpoolChartCompleted;

            // Setup the batcher.

            Batcher = batcher;
            Batcher.DoBatchActionAsync += OnDoBatchActionAsync;
            Batcher.GeneratePageContentCompleted += OnGeneratePageContentCompleted;

            _token = token;
            _cache = cache;
        }

        /// <summary>
        /// Occurs when the export progress changes.
        /// </summary>
        /// <remarks>
        /// The callbacks are invoked on the same thread on which the operation is started.
        /// </remarks>
        public event ExportProgressChangedHandler ExportProgressChanged;

        /// <summary>
        /// Occurs when an export completes or is cancelled.
        /// </summary>
        public event ExportCompletedHandler ExportCompleted;

        /// <summary>
        /// Creates the document used for exporting.
        /// </summary>
        private ExportDocument<PayloadBlock<MemoryStream>> CreateExportDocument()
        {
            // Per-file formats share one document type that writes each page to its own file; PDF
            // collects every page into a single file.
            ExportDocument<PayloadBlock<MemoryStream>> doc = null;
            var outputFormat = CurrentJob.ExportOptions.OutputFormat;
            switch (outputFormat)
            {
                case ExportFormatType.BMP:
                case ExportFormatType.GIF:
                case ExportFormatType.PNG:
                case ExportFormatType.XML:
                case ExportFormatType.HTML:
                    {
                        doc = new SingleChartPerPageExportDocument();
                        break;
                    }
                case ExportFormatType.PDF:
                    {
                        doc = new PdfExportDocument();
                        break;
                    }
                // A format added to the enum also needs an entry here and in NormalizeJobInfo.
                default:
                    {
                        throw new NotImplementedException(
                            string.Format(
                                "Format not supported. Format: '{0}'",
                                outputFormat.ToString()));
                    }
            }

            return doc;
        }

        /// <summary>
        /// Factory method that creates an instance of the export document file info.
        /// </summary>
        /// <param name="jobInfo">
        /// Information describing the aspects of the job being processed.
        /// </param>
        /// <param name="cache">
        /// The cache storing the metadata for tickers.
        /// </param>
        /// <param name="error">
        /// Contains the error information if the operation fails.
        /// </param>
        public static FileInfo CreateExportDocumentFileInfo(ExportJobInfo jobInfo, TickerMetadataCache cache, out Exception error)
        {
            if (jobInfo == null)
            {
                throw new ArgumentNullException("jobInfo");
            }

            // Names the document after the last chart and last ticker, or empty ones when there
            // are none, always as page 1.
            var chart = jobInfo.ChartGuiFilePaths.LastOrDefault();
            if (default(FilePathInfo) == chart)
            {
                chart = FilePathInfo.Empty;
            }

            var exportFileInfo =
                CreateExportFileInfo(
                    new Utils.GenerateFileNameArgs
                    {
                        OutputFilePath = jobInfo.ExportOptions.OutputFilePath,
                        Ticker = jobInfo.BatchOptions.Tickers.LastOrDefault() ?? string.Empty,
                        ChartGuiFilePath = chart,
                        ChartlistGuiFilePath = jobInfo.ChartlistGuiFilePath,
                        PageNumber = 1, // Always do the 1st page.
                    },
                    cache,
                    out error);

            return exportFileInfo;
        }

        private static FileInfo CreateExportFileInfo(Utils.GenerateFileNameArgs fileNameArgs, TickerMetadataCache cache, out Exception error)
        {
            return PcPath.TryParseFileInfo(Utils.GenerateFileName(fileNameArgs, cache), out error);
        }

        /// <summary>
        /// Asynchronously export a chartlist document.  If there is more than one chart to be exported,
        /// the output file path of the job is used to construct the multiple
        /// file names that will contain the successive exports.
        /// </summary>
        /// <returns>Returns true if the export operation can be performed, otherwise returns false.</returns>
        /// <remarks>
        /// This method can be invoked from any thread. Export result is reported
        /// on the thread that called this method.
        /// </remarks>
        public bool ExportAsync()
        {
            // With no charts nothing starts and no completion event is raised, so a false return
            // here is the only signal the caller gets.
            if (!CurrentJob.ChartGuiFilePaths.Any())
            {
                return false;
            }

            // Create the proper export doc format.

            ExportDocument<PayloadBlock<MemoryStream>> doc = CreateExportDocument();

            // Capture doc since it will be used across multiple invocations.

            JobState = new ExportJobState(doc);

            // On failure the completion event has already been raised with the error before false
            // is returned.
            if (!InitExportDocument())
            {
                // Export document initialization failure...
                // Export document creation failure. No page will be exported.

                return false;
            }

            // Begins the page loop. Each page then runs InitExportPage, then OnDoBatchActionAsync,
            // then OnSpoolChartCompleted, then OnGeneratePageContentCompleted, then
            // OnExportPageCompleted, and back to InitExportPage.
            InitExportPage();
            return true;
        }

        // Initializes the output document for a new export operation.

        private bool InitExportDocument()
        {
            Exception error;
            var firstFileInfo = CreateExportDocumentFileInfo(CurrentJob, _cache, out error);
            // A null file info means the name template produced no valid path, for example an
            // empty output path; the error comes back through the out parameter.
            if (null == firstFileInfo)
            {
                // Export document creation failure. No page will be exported.

                RaiseExportCompleted(new ExportCompletedEventArgs(error, false));
                return false;
            }

            var docInfo = new ExportDocumentInfo()
            {
                PageSize = CurrentJob.PageSetup.PageSize,
                OutputFilePath = firstFileInfo.FullName,
            };

            try
            {
                JobState.Document.CreateDocument(docInfo);
            }
            catch (ExportDocumentException ex)
            {
                // Export document creation failure. No page will be exported.

                RaiseExportCompleted(new ExportCompletedEventArgs(ex, false));
                return false;
            }

            return true;
        }

        /// <summary>
        /// Performs the tasks need to initialize the export for a new page
        /// by doing layouting, populating render payload and performing batch
        /// actions needed to prepare the batcher for the next request.
        /// </summary>
        private void InitExportPage()
        {
            // Check for cancellation and exit gracefully upon cancel.

            if (_token.IsCancellationRequested)
            {
                // Cancellation is checked only between pages, so a page already in progress
                // finishes before the job stops.
                RaiseExportCompleted(new ExportCompletedEventArgs(null, true));
                return;
            }

            // Check for job complete and exit gracefully if job is complete.

            if (Batcher.IsJobCompleted)
            {
                // A close failure is reported as the completion error, not thrown; the job state
                // is dropped afterwards so it cannot be reused.
                ExportDocumentException spoolerResult = null;
                try
                {
                    JobState.Document.CloseDocument();
                }
                catch (ExportDocumentException ex)
                {
                    spoolerResult = ex;
                }

                RaiseExportCompleted(new ExportCompletedEventArgs(spoolerResult, false));
                JobState = null;
                return;
            }

            //
            // Layout next page...
            //

            // Make new page struct for keeping track of new page...

            ExportDocumentPageInfo<PayloadBlock<MemoryStream>> pageInfo =
                JobState.Document.CreatePage();

            // The layout needs the page number and the total page count, for example to place
            // footer text such as a page count.
            PageLayoutEngine layout =
                new PageLayoutEngine(Batcher.BatchOptions, CurrentJob.PageSetup, pageInfo.PageNumber, Batcher.PageCount);

            // Copy decorations into page...

            var decorationItems =
                layout.HeaderBlocks
                    .Union(layout.TitleBlocks)
                    .Union(layout.FooterBlocks);
            // The Union calls drop duplicate blocks, so a block found in more than one section is
            // added only once.
            foreach (var item in decorationItems)
            {
                pageInfo.Headings.Add(item);
            }

            // Track page...

            JobState.PageInfo = pageInfo;

            var payloadRectangles = layout.GetPayloadRects();

            // Track the number of payloads the page has...

            JobState.PagePayloadQueue = new Queue<Rect>(payloadRectangles);
            // Saves the slot count before anything is dequeued; progress is calculated from this
            // fixed count.
            JobState.PagePayloadCount = JobState.PagePayloadQueue.Count;

            // Next, get the content from the next jobInfo item...
            // This will result in the OnDoBatchActionAsync event being raised.

            Batcher.GeneratePageContentAsync();
        }

        /// <summary>
        /// Raised after the content has been generated for a page, which can then be used to
        /// persist that content to the export device.
        /// </summary>
        private void OnGeneratePageContentCompleted(object sender, GeneratePageContentCompletedEventArgs e)
        {
            // report error...

            if (e.Error != null)
            {
                // A page whose content failed to generate is never exported, and the error ends
                // the job.
                OnExportPageCompleted(this, new ExportPageCompletedEventArgs(e.Error));
                return;
            }

            ExportDocumentException spoolerResult = null;
            try
            {
                JobState.Document.ExportPage(JobState.PageInfo);
            }
            catch (ExportDocumentException ex)
            {
                spoolerResult = ex;
            }

            OnExportPageCompleted(this, new ExportPageCompletedEventArgs(spoolerResult));
        }

        /// <summary>
        /// Raised after the Batcher is in need of more data to complete the instructions it's
        /// been given.
        /// </summary>
        private void OnDoBatchActionAsync(object sender, DoBatchActionAsyncEventArgs e)
        {
            var pageInfo = JobState.PageInfo;
            // Per-file documents get a fresh output name for each page, filled in from that page's
            // ticker, chart and page number.
            if (!JobState.Document.SupportsPageLayouting)
            {
                Exception error;
                var chartFileInfo =
                    CreateExportFileInfo(
                        new Utils.GenerateFileNameArgs()
                        {
                            OutputFilePath = CurrentJob.ExportOptions.OutputFilePath,
                            Ticker = e.Ticker,
                            ChartGuiFilePath = e.ChartGuiFilePath,
                            ChartlistGuiFilePath = CurrentJob.ChartlistGuiFilePath,
                            PageNumber = pageInfo.PageNumber,
                        },
                        _cache,
                        out error);

                // Returns without spooling or signalling the batcher, so the job ends here with
                // the completion event.
                if (null == chartFileInfo)
                {
                    // Export document creation failure. No page will be exported.
                    RaiseExportCompleted(new ExportCompletedEventArgs(error, false));
                    return;
                }

                pageInfo.OutputFilePath = chartFileInfo.FullName;
            }

            // Setup payload

            var queue = JobState.PagePayloadQueue;
            // Each batch action uses one layout slot; if more actions are requested than there are
            // slots, the page state is out of step.
            if (queue.Count < 1)
            {
                throw new InvalidOperationException("Logical error occurred processing batch export action.");
            }

            // Setup layout bounds...

            var payload = new PayloadBlock<MemoryStream>()
            {
                Bounds = queue.Dequeue(),
                Payload = null,
            };

            // Let's invoke the Spool now...
            var state = new SpoolChartUserState()
            {
                Block = payload,
                ChartGuiFilePath = e.ChartGuiFilePath,
                Ticker = e.Ticker,
                PageNumber = pageInfo.PageNumber,
            };
            // The user state travels with the spool request, so the completion handler knows which
            // block and chart the output belongs to.
            Spooler.SpoolChartAsync(payload.Bounds.Size, CurrentJob.PageSetup.PageResolution, state);
        }

        /// <summary>
        /// Stores the state for the spool chart operation that will be used in user state
        /// with the callback invocation.
        /// </summary>
        private struct SpoolChartUserState
        {
            /// <summary>
            /// Retrieves or sets the block that will store the payload.
            /// </summary>
            public PayloadBlock<MemoryStream> Block { get; set; }

            /// <summary>
            /// Retrives or sets the full file path of the chart GUI file.
            /// </summary>
            public FilePathInfo ChartGuiFilePath { get; set; }

            /// <summary>
            /// Retrieves or sets the ticker being spooled.
            /// </summary>
            public string Ticker { get; set; }

            /// <summary>
            /// Retrieves or sets the spooled page number.
            /// </summary>
            public int PageNumber { get; set; }
        }

        /// <summary>
        /// Raised when the SpoolChart object has completed spooling its payload, notifies this object
        /// that it can indicate to the Batcher that the operation has been completed.
        /// </summary>
        private void OnSpoolChartCompleted(object sender, SpoolChartCompletedEventArgs e)
        {
            // Check spooling result.

            var state = (SpoolChartUserState)e.UserState;

            var spoolMs = e.Output as MemoryStream;
            // A missing stream ends the job; the spooler's error is wrapped as the inner exception
            // with the chart, ticker and page in the message.
            if (null == spoolMs)
            {
                var msg =
                    string.Format(
                        "Error exporting chart.\nChart: '{0}'\n" +
                        "Identifier: '{1}'\nPage #: '{2}'",
                        state.ChartGuiFilePath,
                        state.Ticker,
                        state.PageNumber);
                RaiseExportCompleted(new ExportCompletedEventArgs(new ArgumentNullException(msg, e.Error), false));
                return;
            }

            // Spooling for this batch operation been completed, bookkeeping...

            var payload = state.Block;
            payload.Payload = spoolMs;
            JobState.PageInfo.Body.Add(payload);
            // Counts across the whole job, not per page, so it is measured against slots per page
            // times page count. For example 4 slots and 3 pages gives 12; after 6 spools progress
            // is 50%.
            ++JobState.SpooledPayloadCount;

            var currentProgress = JobState.SpooledPayloadCount;
            
            // Processes the given args and determines progress.

            var maxProgress = JobState.PagePayloadCount * Batcher.PageCount;
            var progressArgs =
                new ExportProgressChangedEventArgs(
                    WritingProgressChangeLevel.FixedPageWritingProgress,
                    currentProgress,
                    Util.CalculateProgressPercentage(currentProgress, maxProgress));
            OnExportProgressChanged(progressArgs);

            // Acknowledge spooling completion

            Batcher.BatchActionCompleted(new BatchActionCompletedEventArgs(false));
        }

        /// <summary>
        /// Raised when the content of a page has been exported.
        /// </summary>
        private void OnExportPageCompleted(object sender, ExportPageCompletedEventArgs e)
        {
            if (e.Cancelled || e.Error != null)
            {
                RaiseExportCompleted(new ExportCompletedEventArgs(e.Error, e.Cancelled));
                return;
            }

            // Page progress uses the page number, which is taken to count from 1 so that the last
            // page reaches 100%.
            var currentProgress = JobState.PageInfo.PageNumber;

            // Processes the given args and determines progress.

            var maxProgress = Batcher.PageCount;
            var progressArgs =
                new ExportProgressChangedEventArgs(
                    WritingProgressChangeLevel.FixedDocumentWritingProgress,
                    currentProgress,
                    Util.CalculateProgressPercentage(currentProgress, maxProgress));
            OnExportProgressChanged(progressArgs);

            // Initialize next page export.

            InitExportPage();
        }

        /// <summary>
        /// Changes the PageLayout object held by the job's BatchOptions, so every holder of those
        /// options sees the change.
        /// </summary>
        private static void NormalizeJobInfo(ref ExportJobInfo jobInfo)
        {
            PageLayoutInfo info = jobInfo.BatchOptions.PageLayout;
            var outputFormat = jobInfo.ExportOptions.OutputFormat;
            switch (outputFormat)
            {
                case ExportFormatType.BMP:
                case ExportFormatType.GIF:
                case ExportFormatType.PNG:
                case ExportFormatType.HTML:
                case ExportFormatType.XML:
                    {
                        // (Support for export formats that export an individual item to a specific file.)
                        info.ChartsPerPage = 1;
                        info.Layout = PageLayoutInfo.LayoutType.A;
                        break;
                    }
                case ExportFormatType.PDF:
                default:
                    {
                        break;
                    }
            }

            // Normalize charts per page and layout.

            var doesLayoutExist =
                PageLayoutEngine.GetSupportedLayouts(
                    info.ChartsPerPage,
                    info.PageOrientation)
                .Any();
            // A number of charts per page that no layout supports for this orientation falls back
            // to a single chart per page.
            if (!doesLayoutExist)
            {
                info.ChartsPerPage = 1;
                info.Layout = PageLayoutInfo.LayoutType.A;
            }
        }

        #region Event Helper(s)

        private void OnExportProgressChanged(ExportProgressChangedEventArgs e)
        {
            // Above 100% means more payloads were spooled than the layout planned for, so the
            // export is stopped.
            if (e.ProgressPercentage > 100)
            {
                throw new InvalidOperationException("Processed more than expected.");
            }

            var handler = ExportProgressChanged;
            if (null == handler)
            {
                return;
            }

            handler(this, e);
        }

        private void RaiseExportCompleted(ExportCompletedEventArgs e)
        {
            var handler = ExportCompleted;
            if (null == handler)
            {
                return;
            }

            handler(this, e);
        }

        #endregion // handlers

        #region Nested Classes

        /// <summary>
        /// Store's the state as it's mapped to a set of export jobs that as now being batched.
        /// </summary>
        private class ExportJobState
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ExportJobState"/> class.
            /// </summary>
            /// <param name="doc">
            /// Holds the contents of the export operation (one or more individual charts).
            /// Each item tracked inside the document represents one or more charts
            /// depending on the <see cref="IDocumentInfo"/> that describes this job.
            /// </param>
            public ExportJobState(ExportDocument<PayloadBlock<MemoryStream>> doc)
            {
                if (null == doc)
                {
                    throw new ArgumentNullException("doc");
                }

                Document = doc;
            }

            /// <summary>
            /// Retrieves or sets the total number of payloads spooled.
            /// </summary>
            public int SpooledPayloadCount { get; set; }

            /// <summary>
            /// Retrieves or sets the page payload count.
            /// </summary>
            public int PagePayloadCount { get; set; }

            /// <summary>
            /// Retrieves or sets the page payloads that are ready for processing.
            /// </summary>
            public Queue<Rect> PagePayloadQueue { get; set; }

            /// <summary>
            /// Retrieves or sets information about the page being processed.
            /// </summary>
            public ExportDocumentPageInfo<PayloadBlock<MemoryStream>> PageInfo { get; set; }

            /// <summary>
            /// Holds the contents of the export operation (one or more individual charts).
            /// Each item tracked inside the document represents one or more charts
            /// depending on the <see cref="IDocumentInfo"/> that describes this job.
            /// </summary>
            public ExportDocument<PayloadBlock<MemoryStream>> Document { get; private set; }
        }

        #endregion // Nested Classes
    }
}
