/*
 * Parses a row-organized STACH JSON package with CreateFromJson in which a Header row follows a
 * data row, and checks that StachData.Values still puts the header row first in its two-row grid.
 */
using BelreVo.LEO.CoiHook.CydaDex;
using Xunit;

namespace BelreVo.LEO.CoiHook.Tests
{
    /// <summary>A CydaDex table's response as LEO reads it: a row-organized STACH package in JSON.</summary>
    public class StachPackageTests
    {
        [Fact]
        public void AHeaderRowAfterTheDataRowsStillGetsItsGridRowFirst()
        {
            var package = StachPackage.CreateFromJson(@"{""tables"": {""main"": {
                ""definition"": {""columns"": [{""id"": ""c1""}, {""id"": ""c2""}]},
                ""headersDefinition"": {""columns"": [{""id"": ""h1""}, {""id"": ""h2""}]},
                ""data"": {""rows"": [{""cells"": [1, 2]}, {""rowType"": ""Header"", ""cells"": [""Name"", ""Value""]}]}}}}");

            var values = package.StachData.Values;

            Assert.Equal(2, values.GetLength(0));
            // Row 0 holds the header cells and row 1 the data; the JSON numbers 1 and 2 come back
            // as doubles.
            Assert.Equal(new object[] { "Name", "Value", 1.0, 2.0 }, new[] { values[0, 0], values[0, 1], values[1, 0], values[1, 1] });
        }
    }
}
