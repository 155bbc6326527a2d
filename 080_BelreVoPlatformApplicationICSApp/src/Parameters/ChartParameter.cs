namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using Model.Proxies;

    /// <summary>
    /// A base class for parameters that provide control over the behavior of a chart.
    /// </summary>
    public abstract class ChartParameter : ApplicationParameter
    {
        readonly ChartProxy _chart;

        /// <summary>
        /// Gets the <see cref="ChartProxy"/> that is the source of the <see cref="ApplicationParameter"/>.
        /// </summary>
        public ChartProxy Chart
        {
            get { return _chart; }
        }

        protected ChartParameter(ApplicationParameterDescriptor descriptor, ChartProxy chart)
            : base(descriptor, chart)
        {
            Contract.Requires(descriptor != null);
            Contract.Requires(chart != null);
            // Only Chart-scoped descriptors are accepted, so the registry key is always a chart
            // plus a descriptor.
            Contract.Requires(descriptor.Scope == ParameterScope.Chart);
            _chart = chart;
        }

        /// <summary>
        /// Marks the parameter supported when the chart is an instance of any listed type,
        /// subclasses included. An empty list marks it unsupported.
        /// </summary>
        protected void SetSupportedChartTypes(params Type[] chartTypes)
        {
            IsSupported = chartTypes.Any(t => t.IsInstanceOfType(Chart));
        }
    }
}
