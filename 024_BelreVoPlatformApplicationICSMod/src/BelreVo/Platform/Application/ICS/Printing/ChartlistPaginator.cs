/*
 * Supplies printable pages one at a time through the asynchronous DocumentPaginator path, building
 * each page from a chart batcher and a chart spooler. GetPageAsync creates the page layout and its
 * state, then asks the batcher to generate content. The batcher requests each chart through
 * DoBatchActionAsync, the spooler renders it, and the completion handler stores the image and
 * tells the batcher to continue. When the batcher reports the page finished, the images are
 * applied to the layout and GetPageCompleted is raised. All of this shares a single
 * CurrentPageState, so only one page can be in progress at a time.
 */
using System;
using System.Windows;
using System.Windows.Documents;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Printing
{
    public class ChartlistPaginator : DocumentPaginator
    {
        private PrintJobInfo JobInfo { get; set; }

        private PageState CurrentPageState { get; set; }

        private ISpoolChart Spooler { get; set; }

        private ChartlistBatcher ChartlistBatcher { get; set; }

        #region Class Members

        /// <summary>
        /// The constructor wires up the loop: the batcher asks for charts through
        /// DoBatchActionAsync, the spooler answers through SpoolChartCompleted, and the batcher
        /// signals the finished page through GeneratePageContentCompleted.
        /// </summary>
        public ChartlistPaginator(ChartlistBatcher batcher, PrintJobInfo jobInfo, ISpoolChart spooler)
        {
            if (batcher == null)
            {
                throw new ArgumentNullException("Requires chartlist batcher.");
            }
            if (jobInfo == null)
            {
                throw new ArgumentNullException("Requires print job information.");
            }
            if (spooler == null)
            {
                throw new ArgumentNullException("Requires chart spooler.");
            }

            ChartlistBatcher = batcher;
            ChartlistBatcher.GeneratePageContentCompleted += OnGeneratePageContentCompleted;
            ChartlistBatcher.DoBatchActionAsync += SpoolChart;

            JobInfo = jobInfo;
            Spooler = spooler;
            Spooler.SpoolChartCompleted += OnSpoolChartCompleted;
        }

        /// <summary>
        /// Each batch action renders the next queued chart size at the job's page resolution, so
        /// charts are spooled in the order the page layout listed their rectangles. When the queue
        /// is already empty, it logs this and at once reports the action as completed, with the
        /// flag set to true, so the batcher is not left waiting.
        /// </summary>
        private void SpoolChart(object sender, DoBatchActionAsyncEventArgs e)
        {
            if (CurrentPageState.ChartSizes.Count > 0)
            {
                Spooler.SpoolChartAsync(CurrentPageState.ChartSizes.Dequeue(), JobInfo.PageSetup.PageResolution);
            }
            else
            {
                AtlasLogger.Info("Tried to spool a chart after all charts had already been spooled");
                var args = new BatchActionCompletedEventArgs(true);
                ChartlistBatcher.BatchActionCompleted(args);
            }
        }

        /// <summary>
        /// Gets page block with the specified page number asynchronously.
        /// </summary>
        public override void GetPageAsync(int pageNumber, object userState)
        {
            // The page number is the batcher's generated page count plus one, not the pageNumber
            // argument, so pages are built strictly in sequence. The completion later carries the
            // batcher's or spooler's user state rather than this userState. Replacing
            // CurrentPageState here discards anything collected for an earlier page that had not
            // finished.
            var page = new PageElement(JobInfo.PageSetup, JobInfo.BatchOptions, ChartlistBatcher.GeneratedPageCount + 1, PageCount);
            CurrentPageState = new PageState(page);
            ChartlistBatcher.GeneratePageContentAsync();
        }

        public override DocumentPage GetPage(int pageNumber)
        {
            // Synchronous paging returns DocumentPage.Missing, which PrintJobManager treats as a
            // failed page, so only GetPageAsync yields content.
            return DocumentPage.Missing;
        }

        /// <summary>
        /// Holds what has been collected for the page in progress: the layout, the queue of chart
        /// sizes still to spool, and the images received so far, in spool order.
        /// </summary>
        private class PageState
        {
            public PageElement PageLayout { get; private set; }

            public int PageNumber
            {
                get { return PageLayout.PageNumber; }
            }

            private DocumentPage _documentPage;
            public DocumentPage DocumentPage
            {
                get
                {
                    // The page is built once, on first access. The images are handed to the
                    // layout, which is then measured, arranged to the full page size and updated
                    // on the layout's own dispatcher. SetImageSources throws unless ChartImages
                    // has exactly one entry per rectangle, which is why the completion handler
                    // pads the list first.
                    if (_documentPage == null)
                    {
                        PageLayout.SetImageSources(ChartImages);
                        PageLayout.Dispatcher.Invoke(() =>
                        {
                            PageLayout.Measure(PageLayout.PageSize);
                            PageLayout.Arrange(new Rect(new Point(0, 0), PageLayout.PageSize));
                            PageLayout.UpdateLayout();
                        });

                        _documentPage = new DocumentPage(PageLayout);
                    }
                    return _documentPage;
                }
            }
            public System.Collections.Generic.IList<System.Windows.Media.ImageSource> ChartImages { get; private set; }

            public System.Collections.Generic.Queue<Size> ChartSizes { get; private set; }

            public PageState(PageElement page)
            {
                if (page == null)
                {
                    throw new ArgumentNullException("Must provide page element.");
                }

                PageLayout = page;
                // The sizes are copied into a queue so that each spool request takes the next
                // rectangle's size. For example, a page with three chart rectangles starts with
                // three sizes, and the queue is empty after three spools.
                ChartSizes = new System.Collections.Generic.Queue<Size>(page.GetImageSizes());
                ChartImages = new System.Collections.Generic.List<System.Windows.Media.ImageSource>();
            }
        }

        #endregion

        /// <summary>
        /// Both the page count and its validity come straight from the batcher; the paginator keeps
        /// no count of its own.
        /// </summary>
        public override bool IsPageCountValid
        {
            get { return ChartlistBatcher.IsPageCountValid; }
        }

        public override int PageCount
        {
            get { return ChartlistBatcher.PageCount; }
        }

        /// <summary>
        /// This reads and writes the imageable area of the job's page setup, not the full page
        /// size. Setting it keeps the area's origin and replaces only its size.
        /// </summary>
        public override Size PageSize
        {
            get { return JobInfo.PageSetup.PageImageableArea.Size; }

            set
            {
                JobInfo.PageSetup.PageImageableArea =
                    new Rect(JobInfo.PageSetup.PageImageableArea.Location, value);
            }
        }

        public override IDocumentPaginatorSource Source
        {
            get { return null; }
        }

        #region EventHandlers
        private void OnSpoolChartCompleted(object sender, SpoolChartCompletedEventArgs e)
        {
            // A spool result that is not an ImageSource ends the page with an error that wraps the
            // spool error and names the current page number. That path returns before
            // BatchActionCompleted, so the batch is not advanced from here. A valid image is
            // appended in spool order, and the batcher is then told the action completed.
            var isOutputImage = e.Output as System.Windows.Media.ImageSource;
            if (isOutputImage == null)
            {
                var message = string.Format("Error printing chart.\nPage #: '{0}'", CurrentPageState.PageNumber);
                var ex = new ArgumentNullException(message, e.Error);
                OnGetPageCompleted(new GetPageCompletedEventArgs(null, CurrentPageState.PageNumber, ex, false, e.UserState));
                return;
            }
            else
            {
                CurrentPageState.ChartImages.Add(isOutputImage);
            }

            var args = new BatchActionCompletedEventArgs(false);
            ChartlistBatcher.BatchActionCompleted(args);
        }

        private void OnGeneratePageContentCompleted(object sender, GeneratePageContentCompletedEventArgs e)
        {
            GetPageCompletedEventArgs args;
            // On cancel or error no page is built, so the result carries a null DocumentPage along
            // with the batcher's error and cancel flag.
            if (e.Cancelled || e.Error != null)
            {
                args = new GetPageCompletedEventArgs(null, CurrentPageState.PageNumber, e.Error, e.Cancelled, e.UserState);
            }
            else
            {
                // Sizes still in the queue are charts that were never spooled, and each gets a
                // null image so the count matches the layout's rectangles; PageElement skips null
                // images when it renders. For example, four rectangles with three spooled images
                // leave one size queued, and one null is added.
                foreach (var size in CurrentPageState.ChartSizes)
                    CurrentPageState.ChartImages.Add(null);
                args = new GetPageCompletedEventArgs(CurrentPageState.DocumentPage, CurrentPageState.PageNumber, e.Error, e.Cancelled, e.UserState);
            }

            OnGetPageCompleted(args);
        }
        #endregion
    }
}
