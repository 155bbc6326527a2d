using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System;
using Newtonsoft.Json;
using BelreVo.Interop.IcsPdfExportLib;
using BelreVo.Platform.Application.ICS.General.Serialization;
using BelreVo.Platform.Application.ICS.Batching.Exporting;
using BelreVo.Platform.Application.ICS.Batching;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    /// <summary>
    /// Represents an document that can be exported in the PDF format.
    /// </summary>
    public class PdfExportDocument : ExportDocument<PayloadBlock<MemoryStream>>
    {
        /// <summary>
        /// COM error codes returned by the PDF library, each mapped to a managed exception in
        /// ThrowOnComException.
        /// </summary>
        private const int ErrorInvalidParam = -2147220992;
        private const int ErrorNotSupported = -2147220991;
        private const int ErrorInvalidObject = -2147220990;

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfExportDocument"/> class.
        /// </summary>
        public PdfExportDocument()
        {
            // Each document gets its own COM PDF writer instance.
            PdfDocumentInterface = new IcsPdfExportClass();
        }

        /// <summary>
        /// Gets a value indicating whether the document supports page layouting.
        /// </summary>
        public override bool SupportsPageLayouting
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Create the PDF document for saving chart and other artifact pages.
        /// </summary>
        protected override void CreateDocumentImpl()
        {
            // Serialize the object...

            var documentSerialized =
                JsonConvert.SerializeObject(DocumentInfo);

            // Instantiate the proper object for writing the document...

            try
            {
                PdfDocumentInterface.CreateDocument(documentSerialized);
            }
            catch (COMException ex)
            {
                ThrowOnComException(ex);
                // Codes that ThrowOnComException does not map fall through, and the original
                // COMException is rethrown.
                throw;
            }
        }

        /// <summary>
        /// Write page to the PDF document.
        /// </summary>
        /// <param name="pageInfo">
        /// The page information that describes the contents of the page to be
        /// exported.
        /// </param>
        protected override void ExportPageImpl(ExportDocumentPageInfo<PayloadBlock<MemoryStream>> pageInfo)
        {
            // Serialization must happen before the streams are disposed, because the payload
            // converter reads their contents.
            var pageSerialized = JsonConvert.SerializeObject(
                pageInfo,
                new FormattedTextBlockConverter(),
                new MemoryStreamPayloadConverter());

            // Cleanup the payload since it will not be needed after it has been
            // written to disk...

            foreach (var memoryStreams in pageInfo.Body.Select(block => block.Payload))
            {
                memoryStreams.Dispose();
            }

            // The body is emptied after disposal so the disposed streams cannot be serialized or
            // used again.
            pageInfo.Body.Clear();
            try
            {
                PdfDocumentInterface.AddPage(pageSerialized);
            }
            catch (COMException ex)
            {
                ThrowOnComException(ex);
                throw;
            }
        }

        /// <summary>
        /// Finalize the PDF document.
        /// </summary>
        protected override void CloseDocumentImpl()
        {
            try
            {
                PdfDocumentInterface.CloseDocument();
            }
            catch (COMException ex)
            {
                ThrowOnComException(ex);
                throw;
            }
        }

        private IIcsPdfExport PdfDocumentInterface { get; set; }

        private void ThrowOnComException(COMException ex)
        {
            // Invalid-object and unsupported codes become ExportDocumentException, which the
            // manager reports as an export error. Invalid-parameter becomes FormatException, which
            // the manager does not catch.
            if (ex.ErrorCode == ErrorInvalidObject)
            {
                throw new ExportDocumentException(ex.Message, ex);
            }

            if (ex.ErrorCode == ErrorInvalidParam)
            {
                throw new FormatException(ex.Message, ex);
            }

            if (ex.ErrorCode == ErrorNotSupported)
            {
                var inner = new InvalidOperationException(ex.Message, ex);
                throw new ExportDocumentException("Encountered an unsupported PDF export operation.", inner);
            }
        }
    }
}
