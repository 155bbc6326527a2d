using BelreVo.Platform.Application.ICS.General;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    /// <inheritdoc />
    /// <summary>
    /// A data structure which can hold data about Yield Curve Charts.
    /// </summary>
    public class YieldCurveChartContent : BaseChartContent
    {
        /// <summary>
        /// Gets the curves.
        /// </summary>
        public readonly IEnumerable<string> Curves;

        /// <summary>
        /// Set if the spread plot is enabled.
        /// </summary>
        public bool? IsSpreadPlotEnabled;

        /// <summary>
        /// Gets the yield curve spread mode.
        /// </summary>
        public YieldCurveSpreadMode? YieldCurveSpreadMode;

        /// <summary>
        /// Gets the spread mode parameter.
        /// </summary>
        public int? SpreadModeParameter;

        /// <summary>
        /// Initializes a new instance of the <see cref="YieldCurveChartContent"/> class.
        /// </summary>
        /// <param name="type">The type.</param>
        /// <param name="curves">The curves.</param>
        public YieldCurveChartContent(ChartType type, IEnumerable<string> curves) : base(type)
        {
            // Curves is read with Any() in IsChartTypeContentEmpty, so null is not allowed; an
            // empty list is.
            Contract.Requires(curves != null);
            Curves = curves;
            IsSpreadPlotEnabled = null;
            YieldCurveSpreadMode = null;
            SpreadModeParameter = null;
            // A non-null identifier object is always set, so this content counts as empty only if
            // Identifiers is cleared later.
            Identifiers = new YieldCurveChartIdentifier();
        }

        /// <inheritdoc />
        protected override void ExtractVariables(Dictionary<string, string> variables)
        {
        }

        /// <inheritdoc />
        protected override bool IsChartTypeContentEmpty() => !Curves.Any() &&
            IsSpreadPlotEnabled == null &&
            SpreadModeParameter == null &&
            Identifiers == null;
    }
}
