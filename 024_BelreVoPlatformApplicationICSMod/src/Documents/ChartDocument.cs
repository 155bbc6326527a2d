using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// A saved chart: its document info, chart type, template XML, drawing tools and charting
    /// features. This is the JSON form the chart files and the workspace keep.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ChartDocument
    {
        private DocumentInfo _documentInfo = DocumentInfo.Empty;
        private string _template = string.Empty;
        private string _drawingTools = string.Empty;
        private ChartingFeatureCollection _featureCollection = new ChartingFeatureCollection();

        /// <summary>
        /// The one empty chart document; <see cref="ICS_Engine"/> ignores updates to it.
        /// </summary>
        public static readonly ChartDocument Empty = new ChartDocument();

        public ChartDocument()
            : this(DocumentInfo.Empty)
        {
        }

        public ChartDocument(DocumentInfo docInfo)
        {
            DocumentInfo = docInfo;
            ChartType = ChartType.UNKNOWN;
        }

        [JsonProperty("DocumentInfo")]
        [JsonConverter(typeof(DocumentInfoJsonConverter))]
        public DocumentInfo DocumentInfo
        {
            get { return _documentInfo; }
            set { _documentInfo = value ?? DocumentInfo.Empty; }
        }

        [JsonProperty("ChartType")]
        public ChartType ChartType { get; set; }

        /// <summary>
        /// The chart template XML.
        /// </summary>
        [JsonProperty("Template")]
        public string Template
        {
            get { return _template; }
            set { _template = value ?? string.Empty; }
        }

        /// <summary>
        /// The drawing tools of the chart, as JSON.
        /// </summary>
        [JsonProperty("DrawingTools")]
        public string DrawingTools
        {
            get { return _drawingTools; }
            set { _drawingTools = value ?? string.Empty; }
        }

        [JsonProperty("ChartingFeatures")]
        public ChartingFeatureCollection FeatureCollection
        {
            get { return _featureCollection; }
            set { _featureCollection = value ?? new ChartingFeatureCollection(); }
        }

        [JsonProperty("FormatVersion")]
        public int FormatVersion
        {
            get { return 1; }
        }

        /// <summary>
        /// A new document (from a prototype file) rather than one opened from a saved chart.
        /// </summary>
        public bool IsPrototypeDocument { get; set; }

        /// <summary>
        /// A copy of the document's chart under another document info.
        /// </summary>
        public static ChartDocument CopyDocument(ChartDocument doc, DocumentInfo newDocInfo)
        {
            Contract.Requires(doc != null);

            return new ChartDocument(newDocInfo)
            {
                ChartType = doc.ChartType,
                Template = doc.Template,
                DrawingTools = doc.DrawingTools,
                FeatureCollection = ChartingFeatureCollection.FromJson(doc.FeatureCollection.ToJson()),
                IsPrototypeDocument = doc.IsPrototypeDocument
            };
        }

        public static ChartDocument FromJson(string json)
        {
            Contract.Requires(json != null);

            return JsonConvert.DeserializeObject<ChartDocument>(json);
        }
    }
}
