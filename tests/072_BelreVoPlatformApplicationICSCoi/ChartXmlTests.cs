using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Coi.Tests
{
    /// <summary>
    /// The chart IC.Refresh answers as ChartXml: the chart engine's GetXMLString, read by the
    /// program's chart parser (IC.Refresh itself holds WPF, which Mono cannot load).
    /// </summary>
    public class ChartXmlTests
    {
        [Fact]
        public void TheChartAnsweredHoldsTheObjectsAndCheckpointAttributesTheProgramGaveItAndReadsBackTheSame()
        {
            _DWelleDor chart = new WelleDorClass();
            // As the chart wrapper builds a chart: data with values, a series over them, a plot holding it.
            chart.AddObject("x1", ObjectType.FC_DATA, AddFlags.ADD_INT_DATA, "Dates", new[] { 1, 2 });
            chart.AddObject("y1", ObjectType.FC_DATA, AddFlags.ADD_FLOAT_DATA, "Price", new[] { 10.5, 11.25 });
            chart.AddObject("s1", ObjectType.FC_SERIES, AddFlags.ADD_NO_FLAGS, "ACME", null);
            chart.SetChild("s1", new[] { "x1", "y1" }, ChildFlags.None);
            chart.AddObject("p1", ObjectType.FC_PLOT, AddFlags.ADD_NO_FLAGS, "Plot", null);
            chart.SetChild("p1", "s1", ChildFlags.None);
            chart.SetAttribute("s1", SetFlags.AppendValues | SetFlags.FullyQualified, string.Empty, new[] { "SeriesColor=255", "LineWidth=1" });
            // 072 applies the host's checkpoint: each object's new values in one batch.
            var checkpoint = new ChartStateCheckpointParser("<Object name=\"\" type=\"Chart\"><Object name=\"s1\" type=\"Series\">"
                + "<Attribute name=\"LineWidth\"><OldValue>1</OldValue><NewValue>3</NewValue></Attribute></Object></Object>");
            var changed = checkpoint.getChart().Children.Single();
            chart.SetAttribute(changed.name, SetFlags.sf_DoNotApplyTemplateAndStyles, string.Empty, changed.Attributes.Select(a => a.name + "=" + a.newValue).ToArray());

            var chartXml = (string)chart.ObjectAction(string.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", string.Empty);
            var document = IcsParser.Instance.ParseChart(chartXml);

            var series = document.Series.Single();
            Assert.Equal("s1", series.Name);
            Assert.Equal(new[] { "x1", "y1" }, series.ChildIds);
            Assert.Equal(new[] { "SeriesColor=255", "LineWidth=3" }, series.Attributes);
            Assert.Equal(new[] { "s1" }, document.Plots.Single().ChildIds);
            Assert.Equal(new[] { "10.5", "11.25" }, document.Data.Single(d => d.Id == "y1").Di);

            // A template's preparation puts the chart it read back with SetXMLString.
            _DWelleDor restored = new WelleDorClass();
            restored.ObjectAction(string.Empty, ActionFlags.ACTION_NO_FLAGS, "SetXMLString", chartXml);
            Assert.Equal(chartXml, restored.ObjectAction(string.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", string.Empty));
        }
    }
}
