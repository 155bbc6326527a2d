/*
 * Checks that the fact search setup keeps only entity entries that have a caption and a report
 * with no slash in it, and builds each entry's link from its report name.
 */
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BelreVo.TaskPane.Lib.Tests
{
    /// <summary>
    /// The fact search menu's setup, as the remote setup gives it.
    /// </summary>
    public class FactSearchMenuTests
    {
        [Fact]
        public void EntriesWithoutACaptionOrWithAReportThatIsNoPlainNameAreLeftOut()
        {
            var setup = JObject.Parse(@"{
                'Entities': { 'Company': [
                    { 'Report': 'CompanySnapshot' },
                    { 'Caption': 'M&A Deals', 'Report': 'Deals' },
                    { 'Caption': 'Filings', 'Report': 'Filings/List' } ] },
                'Parameters': { } }");
            var config = new FactSearchMenuItemConfig(() => setup);

            config.Fetch();

            var options = config.EntityOptions["Company"];
            Assert.Equal(new[] { "M&A Deals" }, options.Select(o => o.Caption));
            // The link is the fixed scheme and path with the report name, here Deals, at its end.
            Assert.Equal("syvarel://belrevo/Deals", options[0].Link);
        }
    }
}
