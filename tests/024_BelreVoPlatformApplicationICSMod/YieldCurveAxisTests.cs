using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Utilities;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// The x axes a chart is built with: the date axis (NoOp, points pass through) and the yield
    /// curve's tenor axis, which places every curve of the plot on the tenors of all of them (in
    /// months), spaced by how far apart the tenors are, and names them (3M, 1Y, 10Y). The chart
    /// object itself (ICS_Chart) holds WPF colours and the WPF chart control, which do not load
    /// under Mono; its axes are built here as it builds them, through its AxisFactory.
    /// </summary>
    public class YieldCurveAxisTests
    {
        /// <summary>The tenors of every curve on the yield plot, as the plot's tenor store gives them.</summary>
        private sealed class PlotTenors : ITenorStore
        {
            private readonly IEnumerable<object> _tenors;
            public PlotTenors(params double[] tenors) { _tenors = tenors.Cast<object>(); }
            public IEnumerable<object> GetTenors() { return _tenors; }
        }

        private static DataPoint Yield(double months, double yield)
        {
            return new DataPoint(months, yield);
        }

        [Fact]
        public void AxesAreCreatedOncePerIdentifierAndNewOnesTakeTheNextOne()
        {
            var factory = new AxisFactory();

            var dates = factory.GetOrCreate(XAxisType.NoOp);
            Assert.Same(NoopAxis.Instance, dates);
            Assert.Equal(0UL, dates.AxisIdentifier);

            var first = factory.GetOrCreate(XAxisType.Tenor);
            var second = factory.GetOrCreate(XAxisType.Tenor);
            Assert.IsType<TenorAxis>(first);
            Assert.Equal(1UL, first.AxisIdentifier);
            Assert.Equal(2UL, second.AxisIdentifier);

            // A saved chart names its axes by identifier: the same axis comes back.
            Assert.Same(first, factory.GetOrCreate(first.GetSerializationInfo()));
            Assert.Throws<InvalidOperationException>(() => factory.GetOrCreate(XAxisType.NoOp, 1));

            // An axis read from a file with a high identifier moves the next identifier past it.
            factory.GetOrCreate(XAxisType.Tenor, 7);
            Assert.Equal(8UL, factory.GetOrCreate(XAxisType.Tenor).AxisIdentifier);
        }

        [Fact]
        public void CurvePointsArePlacedOnThePlotsTenors()
        {
            var axis = (TenorAxis)new AxisFactory().GetOrCreate(XAxisType.Tenor);
            axis.ApplyTenorStore(new PlotTenors(1, 3, 6, 12, 24, 60, 120, 360));
            Assert.True(axis.Recalculate());

            var curve = new[] { Yield(3, 5.4), Yield(12, 5.1), Yield(60, 4.3), Yield(120, 4.2) };
            var placed = axis.TranslatePoints(curve).ToList();

            // One point per tenor of the plot. Neighbouring short tenors are one step apart;
            // wider gaps take more (1Y to 2Y two steps, 5Y to 10Y four, 10Y to 30Y six).
            Assert.Equal(new[] { 1, 2, 3, 4, 6, 8, 12, 18 }, placed.Select(p => p.X.ValueAs<int>()));
            var yields = placed.Select(p => p.Y.ValueAs<double>()).ToList();
            Assert.Equal(5.4, yields[1]);
            Assert.Equal(5.1, yields[3]);
            Assert.Equal(4.3, yields[5]);
            Assert.Equal(4.2, yields[6]);
            foreach (int missing in new[] { 0, 2, 4, 7 })
                Assert.Equal((double)NA.Val, yields[missing]);
        }

        [Fact]
        public void TenorsAreNamedInMonthsYearsOrShortCodes()
        {
            var axis = (TenorAxis)new AxisFactory().GetOrCreate(XAxisType.Tenor);
            var names = axis.GetFriendlyNames(new[] { Yield(0, 1), Yield(0.25, 1), Yield(3, 1), Yield(18, 1), Yield(24, 1), Yield(360, 1) })
                .Select(p => (string)p.X.Value);

            Assert.Equal(new[] { "O/N", "1W", "3M", "18M", "2Y", "30Y" }, names);
            Assert.Equal(new[] { "6M", "1Y" }, TenorFriendlyNamer.TranslateTenors(new[] { 6.0, 12.0 }));
        }

        [Fact]
        public void TheDateAxisLeavesPointsAsTheyAre()
        {
            var point = new DataPoint(new DateTime(2023, 1, 31), 106.28);
            var axis = new AxisFactory().GetOrCreate(XAxisType.NoOp);
            Assert.Same(point, axis.TranslatePoint(point));
            Assert.False(axis.Recalculate());
        }
    }
}
