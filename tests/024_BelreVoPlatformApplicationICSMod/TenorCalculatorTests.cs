using BelreVo.Platform.Application.ICS.Model;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// The yield curve's tenor axis keys its tenors in hundredths and names them from those keys.
    /// </summary>
    public class TenorCalculatorTests
    {
        [Fact]
        public void TenorsAreReportedAsTheyWereAdded()
        {
            var tenors = new TenorCalculator();
            // 0.29 * 100 and 1.15 * 100 fall just below 29 and 115 in floating point.
            tenors.AddTenors(new[] { 0.29, 1.15 });

            Assert.Equal(new[] { 0.29, 1.15 }, tenors.AllTenors());
        }
    }
}
