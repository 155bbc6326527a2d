using System.Linq;
using BelreVo.Platform.Presentation.Typeahead;
using Xunit;

namespace BelreVo.Platform.Presentation.Tests
{
    /// <summary>
    /// The typeahead service's reply, turned into entries as the widget's converter has it parsed
    /// (the widget itself is WPF, which does not run here).
    /// </summary>
    public class TypeaheadParsingTests
    {
        private const string Reply =
            "{\"commodities\":{\"rows\":[{\"tickreg\":\"GC\",\"name\":\"Gold\"}]}," +
            "\"countries\":{\"rows\":[{\"Countries\":\"FR\",\"name\":\"France\"},{\"Countries\":\"DE\",\"name\":\"Germany\"}]}}";

        [Fact]
        public void EntriesComeInTheRequestedOrderOfCategories()
        {
            var items = new ParseJSONData().Parse(Reply, "countries,commodities,equity");

            Assert.Equal(new[] { "countries", "countries", "commodities" }, items.Select(i => i.Category));
            Assert.Equal("FR\tFrance", items[0].StringRepresentation);
            Assert.Equal("GC\tGold", items[2].StringRepresentation);
        }

        [Fact]
        public void MalformedRepliesGiveNoEntries()
        {
            Assert.Empty(new ParseJSONData().Parse("{not json", "countries"));
            Assert.Empty(new ParseJSONData().Parse("{\"countries\":{\"rows\":5}}", "countries"));
        }
    }
}
