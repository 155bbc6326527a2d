using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// Informatation about a chart and it's styleset document.
    /// </summary>
    public sealed class ActiveChartDocument
    {
        private readonly ChartDocument _chart;
        private readonly StylesetDocument _styleset;
        private readonly string _referenceData;

        /// <summary>
        /// True styleset may be empty initially and/or may become overridden 
        /// by custom styleset document.
        /// </summary>
        public static ActiveChartDocument Empty
        {
            get
            {
                Contract.Ensures(Contract.Result<ActiveChartDocument>() != null);
                // The styleset is null and the reference data empty, which satisfies the
                // constructor rules.
                ActiveChartDocument empty = new ActiveChartDocument(ChartDocument.Empty, null, string.Empty);
                return empty;
            }
        }

        /// <summary>
        /// Info about the chart document.
        /// </summary>
        public ChartDocument Chart
        {
            get
            {
                // Holds because the constructor requires a non-null chart.
                Contract.Ensures(Contract.Result<ChartDocument>() != null);
                ChartDocument chart = _chart;
                return chart;
            }
        }

        /// <summary>
        /// Info about the styleset. This may be null if not set at the moment
        /// </summary>
        public StylesetDocument Styleset
        {
            get
            {
                return _styleset;
            }
        }

        /// <summary>
        /// Reference data associated with the chart document.
        /// </summary>
        public string ReferenceData
        {
            get
            {
                // Holds because the constructor requires non-null reference data; an empty string
                // means none.
                Contract.Ensures(Contract.Result<string>() != null);
                string referenceData = _referenceData;
                return referenceData;
            }
        }

        /// <summary>
        /// Creates an instance of <see cref="ActiveChartDocument"/> with initial chart and optional styleset info.
        /// </summary>
        public ActiveChartDocument(ChartDocument chart, StylesetDocument styleset, string referenceData)
        {
            Contract.Requires(chart != null);
            Contract.Requires(referenceData != null);

            _chart = chart;
            _styleset = styleset;
            _referenceData = referenceData;
        }

        public static string Serialize(ActiveChartDocument doc)
        {
            Contract.Requires(doc != null);
            Contract.Ensures(Contract.Result<string>() != null);

            var serializer = new ActiveChartDocumentSerializer();
            string serializedInfo = serializer.Serialize(doc);

            return serializedInfo;
        }

        public static ActiveChartDocument Deserialize(string serializedDoc)
        {
            Contract.Requires(serializedDoc != null);
            Contract.Ensures(Contract.Result<ActiveChartDocument>() != null);

            var serializer = new ActiveChartDocumentSerializer();
            ActiveChartDocument deserialized = serializer.Deserialize(serializedDoc);

            return deserialized;
        }
    }
}
