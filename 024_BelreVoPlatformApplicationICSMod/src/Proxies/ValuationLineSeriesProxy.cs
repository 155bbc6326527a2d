using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Line series proxy
    /// </summary>
    public class ValuationLineSeriesProxy : SeriesProxy
    {
        /// <summary>
        /// The valuation line series model object backing this proxy.
        /// </summary>
        private readonly ValuationLineSeries _series;

        /// <summary>
        /// A bound property encapsulating the y value of the line series
        /// </summary>
        private readonly BoundProperty<double> _linePosition;

        /// <summary>
        /// A bound property the encapsulating the index of the parent series.
        /// </summary>
        private readonly BoundProperty<int> _parentSeriesIndex;

        /// <summary>
        /// A bound property encapsulating the per-share denominator information.
        /// </summary>
        private readonly BoundProperty<ValuationLineSeries.PerShareDenominatorInfo> _perShareDenominator;

        /// <summary>
        /// A bound property to show the value of the last date's price for the parent series
        /// </summary>
        private readonly BoundProperty<double> _lastDatePrice;

        /// <summary>
        /// A bound property to show the value of the per share denominator
        /// </summary>
        private readonly BoundProperty<double> _perShareDenominatorValue;

        /// <summary>
        /// A bound property to show the short name (display label) of the parent series
        /// </summary>
        private readonly BoundProperty<string> _parentSeriesShortName;
        

        /// <summary>
        /// The index of the series that is the parent of this series.
        /// </summary>
        public int ParentSeriesIndex
        {
            // Values read here are bound copies refreshed from the model, so they may trail a
            // request still in progress.
            get { return _parentSeriesIndex.Value; }
        }

        /// <summary>
        /// The y value of the line series
        /// </summary>
        public double LinePosition
        {
            get { return _linePosition.Value; }
        }

        /// <summary>
        /// The per-share denominator information.
        /// </summary>
        public ValuationLineSeries.PerShareDenominatorInfo PerShareDenominator
        {
            get { return _perShareDenominator.Value; }
        }

        /// <summary>
        /// A bound property to show the value of the last date's price for the parent series
        /// </summary>
        public double LastDatePrice
        {
            get { return _lastDatePrice.Value; }
        }

        /// <summary>
        /// Sets the metadata information required to use a per-share denominator.
        /// </summary>
        /// <param name="perShareDenominator">Per-share denominator information.</param>
        public Task SetPerShareDenominatorAsync(ValuationLineSeries.PerShareDenominatorInfo perShareDenominator)
        {
            // A null denominator is rejected before any operation is queued.
            System.Diagnostics.Contracts.Contract.Requires(perShareDenominator != null);
     
            // Changing the denominator marks the chart dirty, unlike the position and parent
            // setters below, which do not.
            var task = ChartDirtyActionOnOperation(() =>
            {
                _series.PerShareDenominator = perShareDenominator;
                // Only properties are recomputed, not the data; the redraw flag then shows the
                // result.
                _series.UpdatePropertiesOnly();
            }, OperationBehavior.RequiresRedraw,
            "SetValuationDenominator");

            return task;
        }

        /// <summary>
        /// Sets the parent series using the sub-plot and series indexes.
        /// </summary>
        /// <param name="newVal"> The new parent series index</param>
        public void SetParentSeriesIndexAsync(int newVal)
        {
            // The returned task is dropped, so callers cannot wait for this change or see its
            // failure.
            NonChartDirtyActionOnOperation(() =>
            {
                _series.ParentSeriesIndex = newVal;
                _series.UpdatePropertiesOnly();
            }, OperationBehavior.RequiresRedraw,
            "Change Reference Line Parent");
        }

        /// <summary>
        /// Sets the y-valu of this line series, and updates all other relevant properties
        /// </summary>
        /// <param name="newVal">new Y value</param>
        public Task SetLinePositionAsync(double newVal)
        {
            return NonChartDirtyActionOnOperation(() =>
            {
                // SetLinePosition is used rather than a plain assignment; UpdatePropertiesOnly
                // then refreshes derived values.
                _series.SetLinePosition(newVal);
                _series.UpdatePropertiesOnly();
            }, OperationBehavior.RequiresRedraw,
            "Setting Line Position");
        }

        /// <summary>
        /// Sets the parent of the series using the plot and series ordinal numbers (find order of _plots collection).
        /// </summary>
        /// <param name="parentPlotNum">The index of the plot containing the parent</param>
        /// <param name="parentSeriesNum">The index for the parent series</param>
        public Task SetParentAsync(int parentPlotNum, int parentSeriesNum)
        {
            return NonChartDirtyActionOnOperation(() =>
            {
                // Plot and series numbers follow plot collection order, so reordering plots
                // changes which series they name.
                _series.SetParentSeries(parentPlotNum, parentSeriesNum);
                _series.UpdatePropertiesOnly();
            }, OperationBehavior.RequiresRedraw,
            "Change Reference Line Parent");
        }

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="series">Valuation Reference Line Series.</param>
        /// <param name="coordinator">The coordinator for multi-threaded tasks.</param>
        /// <param name="proxyFactory">The proxy factory.</param>
        public ValuationLineSeriesProxy(ValuationLineSeries series, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(series, coordinator, proxyFactory)
        {
            _series = series;

            // Bind to model series properties.
            _linePosition = BindProperty<double>("LinePosition", _series);
            // Each binding name must match the model property name or the bound value stays at its
            // default.
            _parentSeriesIndex = BindProperty<int>("ParentSeriesIndex", _series);
            _perShareDenominator = BindProperty<ValuationLineSeries.PerShareDenominatorInfo>("PerShareDenominator", _series);
            _lastDatePrice = BindProperty<double>("LastDatePrice", _series);
            // The denominator value and parent short name are bound but have no public accessors
            // here.
            _perShareDenominatorValue = BindProperty<double>("PerShareDenominatorValue", _series);
            _parentSeriesShortName = BindProperty<string>("ParentSeriesShortName", _series);
        }
    }
}
