using System;
using System.IO;
using System.Linq;
using log4net;
using BelreVo.Platform.Application.ICS.Batching.Exporting;
using BelreVo.Platform.Application.ICS.Batching;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    /// <summary>
    /// An export document instance that specifically deals with managing an export document that
    /// stores only a single chart per page and where each page is exported to it's own file.
    /// </summary>
    public class SingleChartPerPageExportDocument : ExportDocument<PayloadBlock<MemoryStream>>
    {
        /// <summary>
        /// Gets a value indicating whether the document supports page layouting.
        /// </summary>
        public override bool SupportsPageLayouting
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SingleChartPerPageExportDocument"/> class.
        /// </summary>
        public SingleChartPerPageExportDocument()
        {
        }

        /// <summary>
        /// Performs any initialization tasks necessary to export a document.
        /// </summary>
        protected override void CreateDocumentImpl()
        {
            // Noop...
        }

        /// <summary>
        /// Export the instructions page by page.
        /// </summary>
        /// <param name="pageInfo"></param>
        /// <remarks>
        /// This method is primarily used to export individual chart artifacts that are not aware of
        /// pagination.  This is very different than other export document types, which load the
        /// chart payloads onto a page/layout and export them all together.  This method simply
        /// saves the content of a chart payload to the location specified in the page info object.
        /// </remarks>
        protected override void ExportPageImpl(ExportDocumentPageInfo<PayloadBlock<MemoryStream>> pageInfo)
        {
            if (null == pageInfo)
            {
                throw new ArgumentNullException("pageInfo");
            }

            // There should be only one chart per page info block..

            using (var block = pageInfo.Body.First().Payload)
            {
                // Next, write the block to file using the page's output path...
                try
                {
                    // ToArray returns only the data written to the stream, not the spare
                    // capacity of the internal buffer.
                    File.WriteAllBytes(pageInfo.OutputFilePath, block.ToArray());
                }
                catch (Exception ex)
                {
                    // Any write failure, such as a bad path or denied access, is rethrown as
                    // ExportDocumentException so it is reported through the normal page error
                    // path.
                    throw new ExportDocumentException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Performs any closing tasks necessary to finalize an export.
        /// </summary>
        protected override void CloseDocumentImpl()
        {
            // Noop...
        }
    }
}
