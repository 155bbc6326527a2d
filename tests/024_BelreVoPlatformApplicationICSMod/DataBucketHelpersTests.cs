using System;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Utilities;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// Helpers over a series' data points: a point picked by its place among the points whose
    /// date and value are both known.
    /// </summary>
    public class DataBucketHelpersTests
    {
        [Fact]
        public void PointsAreCountedFromZeroAmongTheValidOnes()
        {
            var first = new DataPoint(new DateTime(2023, 3, 1), 10.0);
            var missing = new DataPoint(new DateTime(2023, 3, 2), (double)NA.Val);
            var second = new DataPoint(new DateTime(2023, 3, 3), 12.0);
            var points = new[] { first, missing, second };

            Assert.Same(first, DataBucketHelpers.GetDataPointAt(points, 0));
            Assert.Same(second, DataBucketHelpers.GetDataPointAt(points, 1));
            Assert.Null(DataBucketHelpers.GetDataPointAt(points, 2));
        }
    }
}
