/*
 * Writes a formula cache to the cache sheet's XML with CacheSheetXMLSchema.SerializeData and reads
 * it back with DeserializeData, checking that each value keeps its array shape: a one-column table
 * stays object[,] and a list with a null entry stays object[].
 */
using System.Collections.Generic;
using Xunit;

namespace BelreVo.LEO.CoiHook.Tests
{
    /// <summary>The formula cache as the cache sheet keeps it: written to its XML and read back.</summary>
    public class CacheSheetXMLSchemaTests
    {
        [Fact]
        public void AColumnOfATableAndAListComeBackInTheirOwnShapes()
        {
            var cache = new Dictionary<string, object>
            {
                { "ACME-US^P_PRICE(0,-2)", new object[,] { { 105.18 }, { 104.5 }, { 103.9 } } },
                { "ACME-US^P_VOLUME(0,-2)", new object[] { 1200.0, null, 900.0 } },
            };

            var read = CacheSheetXMLSchema.DeserializeData(CacheSheetXMLSchema.SerializeData(cache, 0), out _);

            // Assert.IsType runs before the values are compared, so a column that came back as a
            // flat list fails here rather than at the element comparison.
            Assert.Equal(new object[,] { { 105.18 }, { 104.5 }, { 103.9 } }, Assert.IsType<object[,]>(read["ACME-US^P_PRICE(0,-2)"]));
            Assert.Equal(new object[] { 1200.0, null, 900.0 }, Assert.IsType<object[]>(read["ACME-US^P_VOLUME(0,-2)"]));
        }
    }
}
