using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Property.Calculation;
using BelreVo.Platform.Application.ICS.Utilities;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// A label's running calculations over a series: base values first, then the current points.
    /// </summary>
    public class PropertyCalculationTests
    {
        [Fact]
        public void AverageCountsOnlyValidPoints()
        {
            var average = new Average();
            // The last base point, the current one, is NA.
            average.SetBaseValues(new[] { ResultData.Create(2.0), ResultData.Create(4.0), ResultData.NaData });

            Assert.Equal(3.0, average.CalculateData(new[] { ResultData.NaData }).ValueAs<double>());
        }

        [Fact]
        public void PercentageChangeOfAnNaPointIsNa()
        {
            var change = new PercentageChange();
            change.SetBaseValues(new[] { ResultData.Create(-50.0) });

            Assert.Equal(-10.0, change.CalculateData(new[] { ResultData.Create(-45.0) }).ValueAs<double>(), 9);
            Assert.True(change.CalculateData(new[] { ResultData<double>.NaData }).Value == NA.Val);
        }
    }
}
