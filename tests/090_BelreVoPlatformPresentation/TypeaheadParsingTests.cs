using System;
using System.Collections.Generic;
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

        /// <summary>
        /// ParseJSONData is internal, and Mono cannot read the friends of 090's assembly (it carries WPF's
        /// ThemeInfo, which Mono cannot load): the parser is called by reflection.
        /// </summary>
        private static List<TypeaheadDataSetItem> Parse(string reply, string categories)
        {
            var parser = typeof(TypeaheadDataSetItem).Assembly.GetType("BelreVo.Platform.Presentation.Typeahead.ParseJSONData");
            return (List<TypeaheadDataSetItem>)parser.GetMethod("Parse").Invoke(Activator.CreateInstance(parser), new object[] { reply, categories });
        }

        [Fact]
        public void EntriesComeInTheRequestedOrderOfCategories()
        {
            var items = Parse(Reply, "countries,commodities,equity");

            Assert.Equal(new[] { "countries", "countries", "commodities" }, items.Select(i => i.Category));
            Assert.Equal("FR\tFrance", items[0].StringRepresentation);
            Assert.Equal("GC\tGold", items[2].StringRepresentation);
        }

        [Fact]
        public void MalformedRepliesGiveNoEntries()
        {
            Assert.Empty(Parse("{not json", "countries"));
            Assert.Empty(Parse("{\"countries\":{\"rows\":5}}", "countries"));
        }
    }
}
