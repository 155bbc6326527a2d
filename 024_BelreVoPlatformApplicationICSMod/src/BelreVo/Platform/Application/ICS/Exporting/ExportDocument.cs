/*
 * Defines a base for page-by-page document exports, plus the JSON-serializable settings and page
 * contents it uses. The public methods do the argument checks and page bookkeeping, then hand the
 * format-specific work to the abstract hooks that subclasses implement. A caller sets up the
 * document with CreateDocument, repeatedly gets a numbered page from CreatePage, fills it and
 * passes it to ExportPage, and finishes with CloseDocument. The base class does not enforce this
 * order, so subclasses that rely on DocumentInfo depend on callers doing CreateDocument first.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Serialization;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    public abstract class ExportDocument<T>
    {
        public abstract bool SupportsPageLayouting { get; }

        private int _pageCount;
        public int PageCount
        {
            get { return _pageCount; }
            private set
            {
                // CreatePage only ever adds one to the count, so this throws only if the count
                // wraps past int.MaxValue in an unchecked build.
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("value");
                }
                _pageCount = value;
            }
        }

        public ExportDocumentInfo DocumentInfo { get; private set; }

        public void CreateDocument(ExportDocumentInfo docInfo)
        {
            if (docInfo == null)
            {
                throw new ArgumentNullException("docInfo");
            }

            DocumentInfo = docInfo;
            CreateDocumentImpl();
        }

        protected abstract void CreateDocumentImpl();

        public ExportDocumentPageInfo<T> CreatePage()
        {
            // Pages are numbered from one: the first call moves PageCount from 0 to 1 and returns
            // page 1. Creating a page exports nothing; the caller fills Body and Headings and then
            // passes the page to ExportPage.
            var pageNumber = PageCount + 1;
            PageCount = pageNumber;
            return new ExportDocumentPageInfo<T>(PageCount);
        }

        public void ExportPage(ExportDocumentPageInfo<T> pageInfo)
        {
            if (pageInfo == null)
            {
                throw new ArgumentNullException("pageInfo");
            }

            ExportPageImpl(pageInfo);
        }

        protected abstract void ExportPageImpl(ExportDocumentPageInfo<T> pageInfo);

        public void CloseDocument()
        {
            CloseDocumentImpl();
        }

        protected abstract void CloseDocumentImpl();
    }

    [JsonObject(MemberSerialization.OptIn)]
    public class ExportDocumentInfo
    {
        [JsonProperty("PageSize")]
        [JsonConverter(typeof(SizeJsonConverter))]
        public Size PageSize { get; set; }

        [JsonProperty("OutputFilePath")]
        public string OutputFilePath { get; set; }
    }

    /// <summary>
    /// Opt-in serialization writes only Body and Headings, so OutputFilePath and PageNumber are
    /// left out of the JSON.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ExportDocumentPageInfo<T>
    {
        public string OutputFilePath { get; set; }
        public int PageNumber { get; private set; }

        [JsonProperty("Body")]
        public System.Collections.Generic.ICollection<T> Body { get; private set; }

        [JsonProperty("Headings")]
        public System.Collections.Generic.ICollection<FormattedTextBlock> Headings { get; private set; }

        public ExportDocumentPageInfo(int pageNumber)
        {
            PageNumber = pageNumber;
            Body = new System.Collections.Generic.List<T>();
            Headings = new System.Collections.Generic.List<FormattedTextBlock>();
        }
    }
}
