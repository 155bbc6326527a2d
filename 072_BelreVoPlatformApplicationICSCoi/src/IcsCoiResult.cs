using System;
using System.Diagnostics.Contracts;
using NotNullAttribute = JetBrains.Annotations.NotNullAttribute;
using CanBeNullAttribute = JetBrains.Annotations.CanBeNullAttribute;

namespace BelreVo.Platform.Application.ICS.Coi
{
    /// <summary>
    /// Class containing information about an instance that IC has run as
    /// a COI component.
    /// </summary>
    [Serializable]
    public class IcsCoiResult
    {
        /// <summary>
        /// Backing field for the <see cref="ChartXml" /> property.
        /// </summary>
        private readonly string _chartXml;

        /// <summary>
        /// Gets the Chart Document XML.
        /// </summary>
        /// <value>
        /// The Chart Document XML.
        /// </value>
        [Pure]
        public string ChartXml
        {
            get
            {
                // The constructor requires non-null XML and the field is readonly, so this
                // guarantee always holds.
                Contract.Ensures(Contract.Result<string>() != null);
                return _chartXml;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsCoiResult" /> class.
        /// </summary>
        /// <param name="chartXml">The chart XML representation of the chart document.</param>
        [Pure]
        public IcsCoiResult([NotNull] string chartXml)
        {
            // Null XML is rejected because DispatchEvent writes ChartXml straight back to the
            // host.
            Contract.Requires(chartXml != null);
            _chartXml = chartXml;
        }
    }
}
