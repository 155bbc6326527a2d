using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;

namespace BelreVo.DocViewerOI.Services
{
    using BelreVo.DocViewerOI.Interfaces;
    
    /// <summary>
    /// Pastes the content of the clipboard into Excel.
    /// </summary>
    internal partial class SourceLinkPaster
    {
        /// <summary>
        /// The Excel Application.
        /// </summary>
        private readonly Application _excelApplication;

        /// <summary>
        /// The clipboard content getter.
        /// </summary>
        private readonly IClipboardContentGetter _clipboardContent;

        /// <summary>
        /// Initializes a new instance of the <see cref="SourceLinkPaster"/> class.
        /// </summary>
        /// <param name="excel">The Excel Application.</param>
        /// <param name="content">The clipboard content getter.</param>
        public SourceLinkPaster(Application excel, IClipboardContentGetter content)
        {
            // Both dependencies are stored as given; the clipboard getter is passed in so the
            // paste logic can use another source of text.
            _excelApplication = excel;
            _clipboardContent = content;
        }

        /// <summary>
        /// Deserialized JSON of the doc viewer clipboard content.
        /// </summary>
        internal class DocViewerClipboardContent
        {
            /// <summary>
            /// Gets or sets the Doc Viewer action.
            /// </summary>
            [JsonProperty("action")]
            public string Action { get; set; }

            /// <summary>
            /// Gets or sets the clipboard content items;
            /// </summary>
            [JsonProperty("content")]
            public ContentItem[] Content { get; set; }

            /// <summary>
            /// An item inside the clipboard content json.
            /// </summary>
            public class ContentItem
            {
                /// <summary>
                /// Gets or sets the visible text.
                /// </summary>
                [JsonProperty("text")]
                public string Text { get; set; }

                /// <summary>
                /// Gets or sets the additional info (hidden source link info).
                /// </summary>
                [JsonProperty("additional_info")]
                public AdditionalInfo AdditionalInfo { get; set; }
            }

            /// <summary>
            /// Represents the JSON object containing the hidden source link info.
            /// </summary>
            public class AdditionalInfo
            {
                /// <summary>
                /// Gets or sets the source link.
                /// </summary>
                [JsonProperty("source_link")]
                public string SourceLink { get; set; }
            }
        }
    }
}
