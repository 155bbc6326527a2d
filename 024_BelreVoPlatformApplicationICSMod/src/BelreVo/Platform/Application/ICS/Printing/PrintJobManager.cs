/*
 * Prints a chart list job as a single XPS batch write to the job's printer. PrintAsync opens the
 * batch and requests the first page from the paginator. Each finished page is written to the
 * collator on the dispatcher that created it. The writer's per-page progress report then requests
 * the next page, so pages move forward only as the printer side accepts them. The job ends through
 * OnPrintCompleted, on success, writer cancellation, a bad page or token cancellation. That call
 * sets a flag that stops any further page requests.
 */
using System;
using System.Windows.Documents;
using System.Windows.Documents.Serialization;
using System.Windows.Threading;
using System.Windows.Xps;
using System.Threading;
using System.Printing;
using System.Runtime.CompilerServices;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Printing
{
    public class PrintJobManager
    {
        public event PrintProgressChangedHandler PrintProgressChanged;
        public event PrintCompletedHandler PrintCompleted;

        /// <summary>
        /// Takes the dispatcher of the thread that constructs it, so every collator call made
        /// through Invoke runs synchronously on that thread, whichever thread the call comes from.
        /// </summary>
        private class DocumentWriterDispatcher
        {
            private Dispatcher Dispatcher { get; set; }

            private SerializerWriterCollator VisualsCollator { get; set; }

            public DocumentWriterDispatcher(XpsDocumentWriter docWriter)
            {
                if (docWriter == null)
                {
                    throw new ArgumentNullException("docWriter");
                }

                Dispatcher = Dispatcher.CurrentDispatcher;
                VisualsCollator = docWriter.CreateVisualsCollator();
            }

            public void Invoke(Action<SerializerWriterCollator> func)
            {
                if (func == null)
                {
                    throw new ArgumentNullException("func");
                }
                Dispatcher.Invoke(func, VisualsCollator);
            }
        }

        private readonly CancellationToken _token;

        private PrintJobInfo CurrentJob { get; set; }

        private IUpdateChart ChartUpdater { get; set; }

        private ISpoolChart Spooler { get; set; }

        private ChartlistPaginator _paginator;
        /// <summary>
        /// Built lazily from the current job, so one batcher and one paginator are created per
        /// manager and reused by every later call.
        /// </summary>
        private ChartlistPaginator Paginator
        {
            get
            {
                if (_paginator == null)
                {
                    ChartlistBatcher contentBatcher = new ChartlistBatcher(CurrentJob.BatchOptions, CurrentJob.ChartGuiFilePaths, ChartUpdater);
                    _paginator = new ChartlistPaginator(contentBatcher, CurrentJob, Spooler);
                }

                return _paginator;
            }
        }

        private DocumentWriterDispatcher DocumentWriter { get; set; }

        /// <summary>
        /// Set by OnPrintCompleted and never cleared, so after any completion, error or cancel,
        /// StartPrint requests no more pages.
        /// </summary>
        private bool IsPrintingCompleted { get; set; }

        /// <summary>
        /// This is the zero-based index of the next page to request; the paginator numbers the page
        /// it builds from its batcher's count instead.
        /// </summary>
        private int CurrentPageIndex { get; set; }

        #region Class Members

        public PrintJobManager(PrintJobInfo jobInfo, ISpoolChart spooler, IUpdateChart chartUpdater, CancellationToken token)
        {
            if (jobInfo == null)
            {
                throw new ArgumentNullException("Requires job information.");
            }
            if (spooler == null)
            {
                throw new ArgumentNullException("Requires spooler information.");
            }
            if (chartUpdater == null)
            {
                throw new ArgumentNullException("Requires updater information.");
            }

            CurrentJob = jobInfo;
            Spooler = spooler;
            ChartUpdater = chartUpdater;
            _token = token;
        }
        #endregion

        /// <summary>
        /// Starts printing the job's pages on its printer: a batch write to the printer's XPS
        /// writer, fed one page at a time by the paginator (each written page asks for the next).
        /// Completion comes through PrintCompleted. False when the job could not start.
        /// </summary>
        public bool PrintAsync()
        {
            // An exception thrown before StartPrint returns, including one from the first page
            // request, is turned into a false result. Failures after that arrive through
            // PrintCompleted.
            try
            {
                var writer = PrintQueue.CreateXpsDocumentWriter(CurrentJob.Printer);
                writer.WritingProgressChanged += DocumentWriterWritingProgressChanged;
                writer.WritingCancelled += DocumentWriterWritingCancelled;
                DocumentWriter = new DocumentWriterDispatcher(writer);
                // The batch is opened before any page is requested so that every page joins the
                // same job; the progress handler closes it after the last page.
                DocumentWriter.Invoke(collator => collator.BeginBatchWrite());

                // The handler is subscribed before the first request so the first page's result
                // has somewhere to go.
                Paginator.GetPageCompleted += OnGetPageCompleted;
                CurrentPageIndex = 0;
                StartPrint();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Handle the <see cref="XpsDocumentWriter.WritingProgressChanged"/> event.
        /// </summary>
        private void DocumentWriterWritingProgressChanged(object sender, WritingProgressChangedEventArgs e)
        {
            // XPS only -- level 0 indicates percentage is calculated among pages in one FixedDocument.
            if (WritingProgressChangeLevel.FixedPageWritingProgress != e.WritingLevel)
            {
                return;
            }

            // Progress for page N requests the next page through OnPrintProgressChanged, and once
            // N equals the page count the batch is closed and completion is reported. For example,
            // with 3 pages, progress 1 and 2 request indexes 1 and 2. Progress 3 moves the index
            // to 3, which StartPrint ignores because it is not below 3, and then ends the batch.
            var totalPageCount = Paginator.PageCount;
            var args = PrintProgressChangedEventArgs.Create(e, totalPageCount);
            OnPrintProgressChanged(args);

            if (e.Number < totalPageCount)
            {
                return;
            }
            if (e.Number == totalPageCount) // All pages written.
            {
                DocumentWriter.Invoke(collator => { collator.EndBatchWrite(); });
                OnPrintCompleted(new PrintCompletedEventArgs(false));
            }
            else
            {
                // A reported page number beyond the count ends the job with an
                // InvalidOperationException.
                OnPrintCompleted(new PrintCompletedEventArgs(new InvalidOperationException("Processed more pages than expected."), false));
            }
        }
        /// <summary>
        /// Handle the <see cref="XpsDocumentWriter.WritingCancelled"/> event.
        /// </summary>
        private void DocumentWriterWritingCancelled(object sender, WritingCancelledEventArgs e)
        {
            // Writer cancellation reports completion with the writer's error and the cancel flag
            // set.
            var args = new PrintCompletedEventArgs(e.Error, true);
            OnPrintCompleted(args);
        }

        private void StartPrint()
        {
            // The token is checked only before each page request, so a cancel takes effect at the
            // next page boundary.
            if (_token.IsCancellationRequested)
            {
                OnPrintCompleted(new PrintCompletedEventArgs(true));
                return;
            }

            if (IsPrintingCompleted)
            {
                return;
            }
            // An index at or past the page count requests nothing; completion then comes from the
            // progress report for the final page.
            if (CurrentPageIndex < Paginator.PageCount)
            {
                Paginator.GetPageAsync(CurrentPageIndex);
            }
        }

        private void StartNextPrint()
        {
            ++CurrentPageIndex;
            StartPrint();
        }

        private void OnGetPageCompleted(object sender, GetPageCompletedEventArgs e)
        {
            if (HandleGetPageCompletedError(e))
            {
                return;
            }
            // Invoke runs the write on the dispatcher thread that created the collator.
            DocumentWriter.Invoke(collator => WritePageToCollator(collator, e.DocumentPage));
        }

        private void WritePageToCollator(SerializerWriterCollator collator, DocumentPage page)
        {
            if (collator == null)
            {
                throw new ArgumentNullException("collator");
            }
            if (page == null)
            {
                throw new ArgumentNullException("page");
            }

            // The page is disposed after writing whether or not Write throws, and
            // PrintingCanceledException marks the failure as a cancel. A successful write reports
            // nothing here, because the next page is requested when the writer reports progress
            // for this one.
            bool cancelled = false;
            Exception error = null;
            using (page)
            {
                try
                {
                    collator.Write(page.Visual, CurrentJob.Ticket);
                }
                catch (PrintingCanceledException ex)
                {
                    error = ex;
                    cancelled = true;
                }
                catch (Exception ex)
                {
                    error = ex;
                }
            }

            if (error == null && !cancelled)
            {
                return;
            }
            OnPrintCompleted(new PrintCompletedEventArgs(error, cancelled));
        }

        private bool HandleGetPageCompletedError(GetPageCompletedEventArgs e)
        {
            // The following can lead to the print-manager spinning indefinitely as it waits for the completion of a print-job.
            // This is not ideal since ICS can still export chartlists to .pngs (which is why the PNG tests failed and PDF tests passed).
            // Related JIRA, SCRUM-4993 - [QA Bug] ICS is hanging/crashing intermittently when trying printing
            // The fixed issue was an AarDvark exception with a 0xC0000005 code related to a `MemoryStream` producing the corrupt data.
            if (e.Error != null)
            {
                OnPrintCompleted(new PrintCompletedEventArgs(e.Error, e.Cancelled));
                return true;
            }

            // A result with no error but with a null page, or the Missing page that
            // ChartlistPaginator.GetPage returns, still ends the job.
            if (e.DocumentPage == null || DocumentPage.Missing == e.DocumentPage)
            {
                OnPrintCompleted(new PrintCompletedEventArgs(
                    new ArgumentException("Did not generate a valid page."), e.Cancelled));

                return true;
            }

            return false;
        }

        #region EventHandlers

        /// <summary>
        /// Apart from raising the event, each page-level progress report drives the loop by
        /// requesting the next page; a null argument does neither.
        /// </summary>
        private void OnPrintProgressChanged(PrintProgressChangedEventArgs e)
        {
            if (e == null)
            {
                return;
            }
            if (PrintProgressChanged != null)
            {
                PrintProgressChanged(this, e);
            }

            StartNextPrint();
        }

        /// <summary>
        /// Raises the <see cref="PrintCompleted"/> event.
        /// </summary>
        private void OnPrintCompleted(PrintCompletedEventArgs e)
        {
            // The flag is set before the handlers run, so a StartPrint triggered from a handler
            // already sees the job as finished.
            IsPrintingCompleted = true;
            if (PrintCompleted != null)
            {
                PrintCompleted(this, e);
            }
        }
        #endregion
    }
}
