/*
 * Lines points on a tenor x axis up with the tenors held by a TenorCalculator. AddPoints fills the
 * calculator from incoming points. Recalculate instead rebuilds it from the store given to
 * ApplyTenorStore, which must be called first. TranslatePoints walks the calculator's tenors and
 * yields one point per tenor: the matching input translated to its niner, or otherwise a niner
 * paired with an NA y value. GetFriendlyNames and GetTenorLabels turn numeric tenors into display
 * text.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Utilities;
using System.Diagnostics.Contracts;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    public sealed class TenorAxis : XAxisBase, IXAxis
    {
        private ITenorStore _tenorStore;       
        private readonly TenorCalculator _tenorCalculator  = new TenorCalculator();

        private TenorAxis(ulong axisIdentifier) : base(axisIdentifier, XAxisType.Tenor)
        {
        }

        [NotNull]
        internal static TenorAxis Create(ulong axisIdentifier)
        {
            return new TenorAxis(axisIdentifier);
        }

        public void ApplyTenorStore(ITenorStore tenorStore)
        {
            _tenorStore = tenorStore;
        }

        public IEnumerable<DataPoint> TranslatePoints(IEnumerable<DataPoint> points)
        {
            Contract.Requires(points != null);

            TenorCalculator ninerCalculator = _tenorCalculator;
            // Sorting by x lets the queue be consumed from its front as the loop moves through the
            // tenors.
            Queue<DataPoint> dataPoints = new Queue<DataPoint>(points.OrderBy(p => p.X.ValueAs<double>()));
            foreach (double t in ninerCalculator.AllTenors())
            {
                // NA x values and points below the current tenor are dropped and produce no output
                // of their own. With inputs 1, 2.5, 5 and tenors 1, 2, 5: tenor 1 takes point 1;
                // tenor 2 sees 2.5, which does not match, so it yields a placeholder; tenor 5
                // drops 2.5 and takes 5.
                while (dataPoints.Any() && (dataPoints.Peek().X.Value == NA.Val || NaConvert.Convert<double>(dataPoints.Peek().X.Value) < t))
                {
                    dataPoints.Dequeue();
                }

                if (!dataPoints.Any())
                {
                    // Once the inputs run out, each remaining tenor still yields a placeholder, so
                    // the output always has one point per tenor.
                    yield return new DataPoint(ResultData.Create(_tenorCalculator.GetNiner(t)), ResultData.Create((double)NA.Val));
                }
                else if (dataPoints.Peek().X.ValueAs<double>().AlmostEqual(t))
                {
                    DataPoint dp = dataPoints.Dequeue();
                    yield return TranslatePoint(dp);
                }
                else
                {
                    yield return new DataPoint(ResultData.Create(_tenorCalculator.GetNiner(t)), ResultData.Create((double)NA.Val));
                }
            }
        }

        public DataPoint TranslatePoint(DataPoint dataPoint)
        {
            Contract.Requires(dataPoint != null);

            double key = dataPoint.X.ValueAs<double>();
            int niner;
            // A failed lookup and a lookup that returns NA are both treated as no match.
            if (_tenorCalculator.TryGetNiner(key, out niner) && niner != NA.Val)
            {
                // If the point translates to a niner, then update the X value and clear the Y value
                return dataPoint.With(niner);
            }

            // If the point does not translate, overwrite both X and Y with NA
            return dataPoint.With(NA.NAFromT<int>(), NA.NAFromType(dataPoint.Y.Value.GetType()));
        }

        public void AddPoints(IEnumerable<DataPoint> points)
        {
            Contract.Requires(points != null);

            // Only points with a non-NA y contribute their x as a tenor, so missing values create
            // no axis slot.
            IEnumerable<double> tenors = points
                .Where(point => point.Y.Value != NA.Val)
                .Select(dp => dp.X.ValueAs<double>());
            _tenorCalculator.AddTenors(tenors);
        }

        public bool Recalculate()
        {
            // Clearing first makes the tenor set exactly the store's current tenors, discarding
            // any added earlier by AddPoints. A null store makes the next line throw.
            _tenorCalculator.Clear();
            _tenorCalculator.AddTenors(_tenorStore.GetTenors().Select(NaConvert.Convert<double>));
            return true;
        }

        public IEnumerable<DataPoint> GetFriendlyNames(IEnumerable<DataPoint> points)
        {
            Contract.Requires(points != null);

            IEnumerable<DataPoint> result = points.Select(
                dp =>
                {
                    // The x value is replaced by its display text and the y value is kept
                    // unchanged.
                    string value = dp.X.ValueAs<double>().Friendlyize();
                    return new DataPoint(value, dp.Y.Value);
                });

            return result;
        }

        #region Tenor Specific Functionality [internal]
        internal IEnumerable<double> GetTenors()
        {
            return _tenorCalculator.AllTenors();
        }

        internal IEnumerable<KeyValuePair<string, int>> GetTenorLabels()
        {
            // Pairs whose friendly text compares equal to NA.Val are filtered out.
            return _tenorCalculator.AllPairs()
                .Select(
                    x => new KeyValuePair<string, int>(
                        x.Key.Friendlyize(), x.Value))
                .Where(pair => pair.Key != NA.Val);
        }
        #endregion
    }
}
