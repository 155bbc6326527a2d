using BelreVo.Platform.Browser.Toolbar;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BelreVo.Platform.Browser.Tests
{
    /// <summary>
    /// The browser's toolbar is WPF; this is how each of its components is read from the toolbar's
    /// definition (the page's or the browser's own JSON).
    /// </summary>
    public class ToolbarDefinitionTests
    {
        [Fact]
        public void AComponentKeepsOnlyTheParametersItsDefinitionGives()
        {
            var definition = new ToolbarComponentDefinition(JToken.Parse(
                "{\"Name\":\"IdWidget\",\"Id\":\"id1\",\"Width\":350,\"WidgetArgs\":[\"A=1\",\"B=2\"]}"));

            var parameters = definition.GetParametersMap();

            Assert.Equal("IdWidget", definition.Name);
            Assert.Equal("id1", definition.ID);
            Assert.Equal(350.0, parameters["Width"]);
            Assert.Equal(new[] { "A=1", "B=2" }, (string[])parameters["WidgetArgs"]);
            Assert.Equal(new[] { "Name", "Id", "Width", "WidgetArgs" }, parameters.Keys);

            var plain = new ToolbarComponentDefinition(JToken.Parse("{\"Name\":\"AddressBar\"}"));
            Assert.Equal(new[] { "Name" }, plain.GetParametersMap().Keys);
            Assert.Null(plain.HorizontalAlignment);
        }
    }
}
