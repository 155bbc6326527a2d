/*
 * Reads a chart-state XML checkpoint and copies the changes it records into an ICS_Chart model.
 * ApplyFdsChartChangesFromXml parses the XML and passes each top-level object to
 * GetPlotsFromChangeStateXML. That method keeps FC_PLOT objects and hands their children to the
 * series and axis collectors, which store the attributes whose new value differs from the old one,
 * keyed by plot and then by series or axis name. The plots are then handled in the order the XML
 * lists them. In each plot, non-primary series are applied first, primary series next, then axis
 * label and reference settings, then plot title font colors. A repeated plot or axis name throws
 * ArgumentException, while a repeated series name is logged and merged into the existing entry.
 */
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Model
{
    internal class ChartFormatterUtilities
    {
        /// <summary>
        /// Get the modified chart state using FdsChart.GetChartState, check the parts that we care about, and reconcile
        /// them between the modified chart state and the ICS chart.
        /// </summary>
        /// <param name="icsChart">The chart to be reconciled.</param>
        /// <param name="seriesName">The name of the series to use. It will use the modified chart state to look up this series xml</param>
        /// <param name="seriesAttributes">The attributes in the modified chart state series that have different new and old values</param>
        private static void ReconcileFormatterAttributes(
            ICS_Chart icsChart, string seriesName,
            List<ChartStateCheckpointParser.AttributeR> seriesAttributes)
        {
            // Null arguments throw here, but an empty series name or a series the chart does not
            // know returns silently further down.
            if (icsChart == null)
            {
                throw new ArgumentNullException("icsChart");
            }

            if (seriesAttributes == null)
            {
                throw new ArgumentNullException("seriesAttributes");
            }

            if (string.IsNullOrEmpty(seriesName))
            {
                return;
            }

            // Nothing is applied, and no error is raised, when the chart has no series with this
            // name.
            var series = icsChart.GetSeries(seriesName);
            if (series == null)
            {
                return;
            }

            foreach (var attribute in seriesAttributes)
            {
                // Attributes that IsOverridableAttr rejects are skipped entirely.
                if (ICS_CompSeries.IsOverridableAttr(attribute.name))
                {
                    // NOTE: sigh, only comparison series need to do this. Other say, primary series use
                    //       a different mechanism
                    var compSeries = series as ICS_CompSeries;
                    // For a comparison series, Label is written straight through
                    // SetSeriesAttribute here and then still goes through the dispatch below.
                    if (compSeries != null && string.Equals(FdsChartConstants.Label, attribute.name, StringComparison.OrdinalIgnoreCase))
                    {
                        icsChart.SetSeriesAttribute(seriesName, attribute.name, attribute.newValue);
                    }
                    // When the dispatcher does not handle the attribute on the series object
                    // itself, it falls back to the chart's generic series setter.
                    if (!SeriesAttributeHelper.TryDispatchExplicitlyModeledAttribute(series, attribute.name, attribute.newValue))
                    {
                        icsChart.SetSeriesAttribute(seriesName, attribute.name, attribute.newValue);
                    }
                }
            }
        }

        /// <summary>
        /// Iterates the change state result xml to get plot attributes and series attributes that need to be reconciled
        /// </summary>
        private static void GetPlotsFromChangeStateXML(List<string> plots, Dictionary<string, List<ChartStateCheckpointParser.AttributeR>> attributesByPlot, Dictionary<string, Dictionary<string, List<ChartStateCheckpointParser.AttributeR>>> attributesBySeriesByPlot, Dictionary<string, Dictionary<string, List<ChartStateCheckpointParser.AttributeR>>> attributesByAxisByPlot, ChartStateCheckpointParser.ObjectR plot, IChartWrapper fdsChart)
        {
            List<ChartStateCheckpointParser.AttributeR> plotAttributes;
            Dictionary<string, List<ChartStateCheckpointParser.AttributeR>> attributesBySeries;
            Dictionary<string, List<ChartStateCheckpointParser.AttributeR>> attributesByAxis;

            // Top-level objects of any other type are ignored, so they add nothing to any of the
            // dictionaries.
            if (plot.type == "FC_PLOT")
            {
                // This list keeps the XML order, and that order decides the order in which plots
                // are reconciled later.
                plots.Add(plot.name);

                //Keep a dictionary of all the series attributes to update
                if (attributesBySeriesByPlot.TryGetValue(plot.name, out attributesBySeries)) { throw new ArgumentException("Two of the same plot returned from the change state xml"); }
                // The check above has already thrown on a repeated plot name, so each plot gets a
                // new, empty series dictionary.
                attributesBySeries = new Dictionary<string, List<ChartStateCheckpointParser.AttributeR>>();
                attributesBySeriesByPlot.Add(plot.name, attributesBySeries);

                //Keep a dictionary of all the axis attributes to update
                if (attributesByAxisByPlot.TryGetValue(plot.name, out attributesByAxis)) { throw new ArgumentException("Two of the same plot returned from the change state xml"); }
                attributesByAxis = new Dictionary<string, List<ChartStateCheckpointParser.AttributeR>>();
                attributesByAxisByPlot.Add(plot.name, attributesByAxis);

                // add plot attributes to the list if it has changed
                plotAttributes = new List<ChartStateCheckpointParser.AttributeR>();
                // Only changed attributes are kept, using ordinal string inequality; for example
                // old "0" and new "1" is kept, while old "1" and new "1" is dropped.
                ChartStateCheckpointParser.IterateAttributes(plot, (ChartStateCheckpointParser.AttributeR attr) =>
                {
                    if (attr.newValue != attr.oldValue)
                    {
                        plotAttributes.Add(attr);
                    }
                }, false);
                // Every name added to plots also gets an entry here, which the plot reconciliation
                // step reads later with a direct index.
                attributesByPlot[plot.name] = plotAttributes;

                // Each child is offered to both collectors, and each collector acts only on its
                // own type tag (FC_SERIES or FC_AXIS).
                ChartStateCheckpointParser.IterateChildObjects(plot, delegate (ChartStateCheckpointParser.ObjectR childObject)
                {
                    GetSeriesAttributesFromChangeStateXML(attributesBySeries, childObject, fdsChart);
                    GetAxisAttributesFromChangeStateXML(attributesByAxis, childObject);
                }, false);
            }
        }
        /// <summary>
        /// Fills the per-plot axis dictionary that it is passed, mapping an axis name to that
        /// axis's changed attributes.
        /// </summary>
        private static void GetAxisAttributesFromChangeStateXML(Dictionary<string, List<ChartStateCheckpointParser.AttributeR>> attributesByAxisByPlot, ChartStateCheckpointParser.ObjectR axis)
        {
            if (axis.type == "FC_AXIS")
            {
                List<ChartStateCheckpointParser.AttributeR> attributes;
                // A second axis with the same name under one plot throws, which stops the whole
                // apply.
                if (attributesByAxisByPlot.TryGetValue(axis.name, out attributes)) { throw new ArgumentException("Two of the same series under the same plot returned from the change state xml"); }
                attributes = new List<ChartStateCheckpointParser.AttributeR>();
                attributesByAxisByPlot.Add(axis.name, attributes);

                ChartStateCheckpointParser.IterateAttributes(axis, (ChartStateCheckpointParser.AttributeR attr) =>
                {
                    if (attr.newValue != attr.oldValue)
                    {
                        attributes.Add(attr);
                    }
                }, false);
            }
        }

        private static void GetSeriesAttributesFromChangeStateXML(Dictionary<string, List<ChartStateCheckpointParser.AttributeR>> attributesBySeries, ChartStateCheckpointParser.ObjectR series, IChartWrapper fdsChart)
        {
            List<ChartStateCheckpointParser.AttributeR> attributes;
            if (series.type == "FC_SERIES")
            {
                // Unlike plots and axes, a repeated series name only logs a warning, and its
                // attributes are appended to the list already stored for that name.
                if (attributesBySeries.TryGetValue(series.name, out attributes)) { AtlasLogger.Warn(String.Format("Two of the same series named {0} under the same plot returned from the change state xml", series.name)); }
                else
                {
                    attributes = new List<ChartStateCheckpointParser.AttributeR>();
                    attributesBySeries.Add(series.name, attributes);
                }

                ChartStateCheckpointParser.IterateAttributes(series, (ChartStateCheckpointParser.AttributeR attr) =>
                {
                    // SeriesColor is added whether or not its value changed, and the general
                    // change check below also runs on it.
                    if (attr.name == FdsChartConstants.SeriesColor)
                    {
                        // We use the special case "ICS_ATTRIBUTE_DEFAULTED" value here, because we want to skip over this
                        // attribute until ICS gets a chance to explicitly set it.
                        if (fdsChart.GetAttribute<bool>(series.name, GetFlags.GET_NO_FLAGS, FdsChartConstants.SeriesColor))
                        {
                            attr.newValue = "ICS_ATTRIBUTE_DEFAULTED";
                        }
                        attributes.Add(attr);
                    }

                    // Apart from SeriesColor, an attribute is kept only when its new and old
                    // strings differ.
                    if (attr.newValue != attr.oldValue)
                    {
                        attributes.Add(attr);
                    }
                }, false);
            }
        }

        /// <summary>
        /// Attempts to apply attribute changes from an FdsChartState XML string, to the specified ICS_Chart.
        /// Only recognized/supported changes will be merged into the ICS_Chart model.
        /// </summary>
        /// <param name="chartXml">The FdsChartState XML string to apply to the model.</param>
        /// <param name="icsChart">The ICS_Chart whose model state should be updated.</param>
        public static void ApplyFdsChartChangesFromXml(string chartXml, ICS_Chart icsChart)
        {
            // Only the chart is checked here; how chartXml is handled, including null or empty
            // input, is left to the parser.
            if (icsChart == null)
            {
                throw new ArgumentNullException("icsChart");
            }
            var modifiedChartState = new ChartStateCheckpointParser(chartXml);

            var plots = new List<string>();
            var attributesBySeriesByPlot = new Dictionary<string, Dictionary<string, List<ChartStateCheckpointParser.AttributeR>>>();
            var attributesByAxisByPlot = new Dictionary<string, Dictionary<string, List<ChartStateCheckpointParser.AttributeR>>>();
            var attributesByPlot = new Dictionary<string, List<ChartStateCheckpointParser.AttributeR>>();

            // The chart wrapper is fetched once and passed down, where the series collector uses
            // it to read the SeriesColor flag.
            var fdsChart = icsChart.State.GetChart();

            ChartStateCheckpointParser.IterateChildObjects(modifiedChartState.getChart(), delegate (ChartStateCheckpointParser.ObjectR plot)
            {
                GetPlotsFromChangeStateXML(plots, attributesByPlot, attributesBySeriesByPlot, attributesByAxisByPlot, plot, fdsChart);
            }, false);

            // Each plot collected from the XML is reconciled fully (series, then axes, then title
            // colors) before the next plot starts.
            foreach (var plotName in plots)
            {
                var unreconciledPrimarySeriesAttributeOps = new List<KeyValuePair<string, List<ChartStateCheckpointParser.AttributeR>>>();

                Dictionary<string, List<ChartStateCheckpointParser.AttributeR>> attributesBySeries;
                if (attributesBySeriesByPlot.TryGetValue(plotName, out attributesBySeries))
                {
                    foreach (var pair in attributesBySeries)
                    {
                        var seriesName = pair.Key;

                        // On charts that are not price charts this stays empty, so it never
                        // matches a non-empty series name and every series is applied at once.
                        var primarySeriesName = "";
                        var ppPart = icsChart as ICS_PriceChart;
                        if (ppPart != null)
                        {
                            primarySeriesName = ppPart.GetPrimarySeries(seriesName);
                        }

                        // For example, if GetPrimarySeries("S1") returns "S1", then S1 is a
                        // primary series and is deferred; a series that maps to a different name
                        // is applied right away.
                        if (primarySeriesName == seriesName)
                        {
                            //We can defer applying primary series attributes until all comparison series have been reconciled
                            //This defends against a bug where getting/setting fdschart attributes or colors for comparison series
                            //can modify the primary series state in odd ways.
                            unreconciledPrimarySeriesAttributeOps.Add(pair);
                        }
                        else
                        {
                            ReconcileFormatterAttributes(icsChart, pair.Key, pair.Value);
                        }
                    }
                }

                #region Post primary series reconciliation
                // Deferred primary series are applied only after every other series in this plot
                // has been reconciled.
                foreach (var pair in unreconciledPrimarySeriesAttributeOps)
                {
                    ReconcileFormatterAttributes(icsChart, pair.Key, pair.Value);
                }
                #endregion

                #region Axis reconcilliation
                // The attributesBySeries variable is reused here, but the dictionary it now holds
                // is keyed by axis name.
                if (attributesByAxisByPlot.TryGetValue(plotName, out attributesBySeries))
                {
                    foreach (var pair in attributesBySeries)
                    {
                        foreach (var attribute in pair.Value)
                        {
                            // A changed Label sets the X label mode to manual and stores XLabel as
                            // "True" when the new value is "1", and "False" for any other value.
                            if (attribute.name == "Label" && attribute.newValue != attribute.oldValue)
                            {
                                icsChart.SetXLabelModeManual(true);
                                SetBuildPlotAttribute(icsChart, plotName, "XLabel", (attribute.newValue == "1").ToString());
                            }

                            // The group captures the Y axis prefix, for example "Y" from "Y_AXIS"
                            // or "Y2" from "Y2_AXIS"; other axis names do not match, and their
                            // Reference attributes are skipped.
                            var regex = new System.Text.RegularExpressions.Regex(@"(Y\d?)_AXIS");
                            var match = regex.Match(pair.Key);
                            if (match.Success && attribute.name.Contains("Reference"))
                            {
                                // For example, axis "Y2_AXIS" with attribute "ReferenceLine" gives
                                // the plot attribute name "Y2ReferenceLine".
                                var axisYName = match.Groups[1].Value + attribute.name;
                                var isReferenceLine = new System.Text.RegularExpressions.Regex(@"^Y\d?ReferenceLine$");
                                // Only an exact Y or Y-digit ReferenceLine name is turned into a
                                // "True" or "False" string and logged; any other attribute
                                // containing "Reference" is stored with its raw new value.
                                if (isReferenceLine.Match(axisYName).Success)
                                {
                                    var refLine = attribute.newValue == "1";
                                    SetUserPlotAttribute(icsChart, plotName, axisYName, refLine.ToString());
                                    LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new
                                    {
                                        referenceLine = new
                                        {
                                            refLine = refLine,
                                        },
                                    });
                                }
                                else
                                {
                                    SetUserPlotAttribute(icsChart, plotName, axisYName, attribute.newValue);
                                }
                            }
                        }
                    }
                }
                #endregion

                #region Plot reconciliation
                ICS_Plot icsPlot;
                // When the model has no plot with this name, the title colors are left unchanged.
                if (icsChart.TryGetPlot(plotName, out icsPlot))
                {
                    // The dictionary starts from the plot's current colors, so label locations
                    // that have no change keep their existing color.
                    IDictionary<LabelLocation, TitleColorOption> colors = new Dictionary<LabelLocation, TitleColorOption>();

                    foreach (var labelLocation in PlotTitleColors.PlotLabelLocations)
                    {
                        colors[labelLocation] = icsPlot.TitleColors.GetTitleColor(labelLocation);
                    }

                    var didChangePlotTitle = false;
                    foreach (var attribute in attributesByPlot[plotName])
                    {
                        foreach (var labelLocation in PlotTitleColors.PlotLabelLocations)
                        {
                            // The expected attribute is the location's FdsAttribute name followed
                            // by "FontColor", and it is matched with a case-insensitive
                            // comparison.
                            var fdsAttributeName = string.Format("{0}FontColor", labelLocation.GetAttribute<FdsAttribute>().FdsAttributeName);
                            int newColor;

                            // A value that does not parse as an int is ignored for that location.
                            if (string.Equals(attribute.name, fdsAttributeName, StringComparison.InvariantCultureIgnoreCase) &&
                                int.TryParse(attribute.newValue, out newColor))
                            {
                                didChangePlotTitle = true;
                                colors[labelLocation] = new SpecificColor(newColor);
                            }
                        }
                    }

                    // A new PlotTitleColors is assigned only when at least one color parsed, so
                    // the property is never reset when nothing changed.
                    if (didChangePlotTitle)
                    {
                        icsPlot.TitleColors = new PlotTitleColors(colors);
                    }
                }
                #endregion
            }
        }

        /// <summary>
        /// Returns false and changes nothing when the chart has no plot with this name; otherwise
        /// it updates the plot's build attribute.
        /// </summary>
        private static bool SetBuildPlotAttribute(ICS_Chart icsChart, string plotName, string attributeName, string attributeValue)
        {
            ICS_Plot plot;
            if (!icsChart.TryGetPlot(plotName, out plot))
            {
                return false;
            }
            plot.ObjectAttributes.ChangeBuildAttribute(attributeName, attributeValue);
            return true;
        }

        /// <summary>
        /// Works like SetBuildPlotAttribute, but writes to the plot's user attributes instead of
        /// its build attributes.
        /// </summary>
        private static bool SetUserPlotAttribute(ICS_Chart icsChart, string plotName, string attributeName, string attributeValue)
        {
            ICS_Plot plot;
            if (!icsChart.TryGetPlot(plotName, out plot))
            {
                return false;
            }
            plot.ObjectAttributes.ChangeUserAttribute(attributeName, attributeValue);
            return true;
        }
    }
}
