/*
 * Collects tenors for a yield curve plot: the X values of every data point of every series
 * anywhere in the plot's child tree that is flagged as a tenor calculation component.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve
{
    public class YieldCurveTenorStore : ITenorStore
    {
        private readonly ICS_Plot _yieldPlot;

        public YieldCurveTenorStore(ICS_Plot yieldPlot)
        {
            Contract.Requires(yieldPlot != null, "yieldPlot != null");
            _yieldPlot = yieldPlot;
        }

        public IEnumerable<object> GetTenors()
        {
            // The query runs again on each enumeration, so it reflects the plot's current data;
            // null data entries are skipped, duplicates are kept, and the X values come back boxed
            // as object.
            return _yieldPlot.GetAllChildrenObjects()
                             .OfType<ICS_Series>()
                             .Where(x => x.TenorCalculationComponent)
                             .SelectMany(s => s.DataOnFdsChart)
                             .Where(x => x != null)
                             .SelectMany(d => d.GetUnscaledDataPoints())
                             .Select(point => point.X.Value);
        }
    }
}
