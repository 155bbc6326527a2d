/*
 * Holds three case-insensitive lookup tables, built once in the static constructor, that map
 * template attribute names for charts, plots and series to an AttributeDispatchInfo. Each entry
 * pairs a flag or predicate with an optional handler. Handlers in the nested dispatch classes read
 * the attribute value from DispatchFuncArgs and write it onto the target ICS object. Handlers that
 * parse numbers, booleans or axis names mostly leave the target unchanged when parsing fails; the
 * series-number handler falls back to 0 instead. The plot and series tables are extended in loops
 * from attribute lists held elsewhere, so a duplicate key there makes type initialization fail.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects {
    using System.Diagnostics.Contracts;

    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
    using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
    using BelreVo.Platform.Application.ICS.Utilities;
    using BelreVo.Platform.WelleDor;

    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Media;

    /// <summary>
    /// this class registers attribute dispatchers that update ICS objects given a set of attributes in a chart template file
    /// this differs from the "ChartChangedEvent" methods because it is not triggered by setting a change, and instead happens
    /// when template attributes are initially applied to the ICS state.
    /// </summary>
    static class AttributeDispatchInfoRegistry {
        /// <summary>
        /// Chart-level table keyed by template attribute name; lookups ignore case because of the
        /// comparer chosen in GenerateChartRegistry.
        /// </summary>
        public static readonly IDictionary<string, AttributeDispatchInfo<ICS_Chart>> ChartRegistry;

        /// <summary>
        /// Plot-level table, including one predicate-based entry per date range X axis attribute.
        /// </summary>
        public static readonly IDictionary<string, AttributeDispatchInfo<ICS_Plot>> PlotRegistry;

        /// <summary>
        /// Series-level table, including one entry per end-of-line label attribute.
        /// </summary>
        public static readonly IDictionary<string, AttributeDispatchInfo<ICS_Series>> SeriesRegistry;


        /// <summary>
        /// Runs once, before the first access to any of the three fields, so callers always see
        /// fully built tables. An exception thrown while building one surfaces as a
        /// TypeInitializationException on every later access.
        /// </summary>
        static AttributeDispatchInfoRegistry() {
            ChartRegistry = GenerateChartRegistry();
            PlotRegistry = GeneratePlotRegistry();
            SeriesRegistry = GenerateSeriesRegistry();
        }

        static IDictionary<string, AttributeDispatchInfo<ICS_Chart>> GenerateChartRegistry() {
            // OrdinalIgnoreCase makes a lookup of "menuxml" hit the "MenuXML" entry. The
            // collection initializer calls Add, so two keys that differ only in case would throw.
            return new Dictionary<string, AttributeDispatchInfo<ICS_Chart>>(StringComparer.OrdinalIgnoreCase) {
                { "MenuXML", new AttributeDispatchInfo<ICS_Chart>(true, null) },
                { "CrosshairsEnabled", new AttributeDispatchInfo<ICS_Chart>(true, null) },
                {
                    FdsChartConstants.Label,
                    new AttributeDispatchInfo<ICS_Chart>(
                        false,
                        ChartAttributeDispatch.DispatchChartLabelAttribute)
                },
            };
        }

        static IDictionary<string, AttributeDispatchInfo<ICS_Plot>> GeneratePlotRegistry() {
            // Built as a local rather than returned directly because the loop below adds more keys
            // before the table is published.
            var returnVal = new Dictionary<string, AttributeDispatchInfo<ICS_Plot>>(StringComparer.OrdinalIgnoreCase) {
                {
                    "Visible",
                    new AttributeDispatchInfo<ICS_Plot>(
                        true,
                        PlotAttributeDispatch.DispatchPlotVisibleAttribute)
                },
                { "MenuXML", new AttributeDispatchInfo<ICS_Plot>(true, null) },
                { FdsChartConstants.EmptyPlotMessage, new AttributeDispatchInfo<ICS_Plot>(true, null) },
                {
                    FdsChartConstants.Label,
                    new AttributeDispatchInfo<ICS_Plot>(
                        false,
                        PlotAttributeDispatch.DispatchPlotLabelAttribute)
                },
                { FdsChartConstants.XAxisAttrbutePrefix + FdsChartConstants.ZoomMouseScroll, new AttributeDispatchInfo<ICS_Plot>(true, null) },
                { FdsChartConstants.XAxisAttrbutePrefix + FdsChartConstants.ThreshMax, new AttributeDispatchInfo<ICS_Plot>(true, null) },
                { FdsChartConstants.XAxisAttrbutePrefix + FdsChartConstants.ThreshMin, new AttributeDispatchInfo<ICS_Plot>(true, null) },
                {
                    FdsChartConstants.XAxisAttrbutePrefix + FdsChartConstants.IntradayScaleMajorUnitBGColor,
                    new AttributeDispatchInfo<ICS_Plot>(true, null)
                },
                {
                    FdsChartConstants.XAxisAttrbutePrefix + FdsChartConstants.AlternatingBackgroundFactor,
                    new AttributeDispatchInfo<ICS_Plot>(true, null)
                },
                {
                    FdsChartConstants.XAxisAttrbutePrefix + FdsChartConstants.IntradayScaleMajorUnitBGStyle,
                    new AttributeDispatchInfo<ICS_Plot>(true, null)
                },
                {
                    FdsChartConstants.XAxisAttrbutePrefix + FdsChartConstants.ZoomSliderStickyMode,
                    new AttributeDispatchInfo<ICS_Plot>(true, null)
                },
                {
                    FdsChartConstants.XAxisAttrbutePrefix + FdsChartConstants.AlternatingBackground,
                    new AttributeDispatchInfo<ICS_Plot>(true, null)
                }, 
                { FdsChartConstants.WeekType, new AttributeDispatchInfo<ICS_Plot>(true, null) },
            };

            // Each date range attribute is stored under the X axis prefix plus its name. Instead
            // of a constant flag, its first argument is a predicate that yields true only when the
            // owning chart's type behaviour reports the Historical frequency type. Dictionary.Add
            // throws if a prefixed name already exists in the initializer above.
            foreach (string attribute in DateRangeXAxisAttributes.Default.AllAttributes) {
                returnVal.Add(
                    FdsChartConstants.XAxisAttrbutePrefix + attribute,
                    new AttributeDispatchInfo<ICS_Plot>(
                        banFromAttrManagerFuncArgs =>
                            banFromAttrManagerFuncArgs.Target.ChartParent.ChartTypeBehavior.SupportedFrequencyType ==
                            FrequencyType.Historical,
                        null));
            }

            return returnVal;
        }

        static IDictionary<string, AttributeDispatchInfo<ICS_Series>> GenerateSeriesRegistry() {
            // Same case-insensitive comparer as the chart and plot tables, so template attribute
            // names match regardless of case.
            var returnVal = new Dictionary<string, AttributeDispatchInfo<ICS_Series>>(StringComparer.OrdinalIgnoreCase) {
                { "MenuXML", new AttributeDispatchInfo<ICS_Series>(true, null) },
                {
                    FdsChartConstants.SeriesNumber,
                    new AttributeDispatchInfo<ICS_Series>(
                        true,
                        SeriesAttributeDispatch.DispatchSeriesNumberAttribute)
                },
                {
                    FdsChartConstants.SeriesColor,
                    new AttributeDispatchInfo<ICS_Series>(
                        false,
                        SeriesAttributeDispatch.DispatchSeriesColorAttribute)
                },
                { FdsChartConstants.ColorIsIndex, new AttributeDispatchInfo<ICS_Series>(true, null) },
                {
                    FdsChartConstants.DrawStyle,
                    new AttributeDispatchInfo<ICS_Series>(
                        false,
                        SeriesAttributeDispatch.DispatchDrawStyleAttribute)
                },
                {
                    "OnYAxis",
                    new AttributeDispatchInfo<ICS_Series>(
                        false,
                        SeriesAttributeDispatch.DispatchOnYAxisAttribute)
                },
                { FdsChartConstants.SeriesConditionalColorAutoUpdateAttributeName, new AttributeDispatchInfo<ICS_Series>(true, null) },
                {
                    FdsChartConstants.SeriesConditionalColorAttributeName,
                    new AttributeDispatchInfo<ICS_Series>(
                        false,
                        SeriesAttributeDispatch.DispatchSeriesConditionalColorAttribute)
                },
                {
                    "Visible",
                    new AttributeDispatchInfo<ICS_Series>(
                        true,
                        SeriesAttributeDispatch.DispatchVisibleAttribute)
                },
                {
                    FdsChartConstants.Label,
                    new AttributeDispatchInfo<ICS_Series>(
                        false,
                        SeriesAttributeDispatch.DispatchLabelAttribute)
                }
            };

            // Every end-of-line label attribute shares the same handler, which tells them apart
            // through args.AttributeName. A name colliding with an initializer key throws here.
            foreach (string eolLabelAttribute in SeriesQuickLabelsData.EndOfLineLabelAttributes) {
                returnVal.Add(
                    eolLabelAttribute,
                    new AttributeDispatchInfo<ICS_Series>(
                        false,
                        SeriesAttributeDispatch.DispatchEndOfLineLabelAttribute));
            }

            return returnVal;
        }

        static class SeriesAttributeDispatch {
            /// <summary>
            /// Writes the template format string and then, for pie and financial charts, writes the
            /// previous string back. For those two chart types the stored value ends up unchanged,
            /// although the setter still runs twice.
            /// </summary>
            public static void DispatchLabelAttribute(AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs args) {
                ICS_Series target = args.Target;
                string attributeValue = args.AttributeValue;

                string oldFormatString = target.LabelFormatString;

                target.LabelFormatString = attributeValue;

                // The chart type is fetched separately for each comparison; both calls go through
                // target.State.
                bool isPieChart = target.State.GetIcsChart().GetChartType() == ChartType.PieChart;
                bool isFinancialChart = target.State.GetIcsChart().GetChartType() == ChartType.FinancialChart;

                if (isPieChart || isFinancialChart) {
                    target.LabelFormatString = oldFormatString;
                }
            }

            /// <summary>
            /// Handles three cases. The defaulted marker resets the color to a SolidColorSetting
            /// built with true and a default Color. An integer is converted to a Color through
            /// FdsChartUtilities. Any other text leaves ColorSetting untouched.
            /// </summary>
            public static void DispatchSeriesColorAttribute(AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs args) {
                ICS_Series seriesToSet = args.Target;

                if (args.AttributeValue == "ICS_ATTRIBUTE_DEFAULTED") {
                    seriesToSet.ColorSetting = new SolidColorSetting(true, new Color());
                    return;
                }

                int dataServiceColorValue;
                if (int.TryParse(args.AttributeValue, out dataServiceColorValue)) {
                    Color dispatchColor = FdsChartUtilities.FdsChartAttributeValueToColor(dataServiceColorValue);

                    var targetAsSolidColor = seriesToSet.ColorSetting as SolidColorSetting;
                    // If the series already has a solid setting of the same color, it is kept as
                    // is, including its first constructor flag, rather than being replaced by one
                    // built with false.
                    if (targetAsSolidColor != null && targetAsSolidColor.Color == dispatchColor) {
                        return;
                    }

                    seriesToSet.ColorSetting = new SolidColorSetting(false, dispatchColor);
                }
            }

            /// <summary>
            /// The template value is the visibility, while the series stores the inverse as
            /// UserHasHiddenSeries. When the parse yields false, the flag becomes true; when the
            /// parse fails, the flag is left as it was.
            /// </summary>
            public static void DispatchVisibleAttribute(AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs args) {
                ICS_Series seriesToSet = args.Target;
                bool fdsChartStateVisiblity = true;

                if (FdsChartUtilities.TryParseTemplateBool(args.AttributeValue, ref fdsChartStateVisiblity)) {
                    seriesToSet.UserHasHiddenSeries = !fdsChartStateVisiblity;
                }
            }

            /// <summary>
            /// Stores the raw attribute text as ColorThreshold without parsing or checking it here.
            /// </summary>
            public static void DispatchSeriesConditionalColorAttribute(AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs args) {
                Contract.Requires(args != null);
                string jsonString = args.AttributeValue;
                args.Target.ColorThreshold = jsonString;
            }

            /// <summary>
            /// int.TryParse sets its out value to 0 on failure, so a non-numeric value such as
            /// "abc" still calls SetSeriesAutoColorIndex, with 0.
            /// </summary>
            public static void DispatchSeriesNumberAttribute(AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs args) {
                Contract.Requires(args != null);
                string attributeValue = args.AttributeValue;
                ICS_Series target = args.Target;
                int seriesAutoColorIndex = 0;
                int.TryParse(attributeValue, out seriesAutoColorIndex);
                target.SetSeriesAutoColorIndex(seriesAutoColorIndex);
            }

            /// <summary>
            /// Changes the draw style only when the value is an integer and that integer converts
            /// to an IcsDrawStyle. Otherwise the series keeps its current style.
            /// </summary>
            public static void DispatchDrawStyleAttribute(AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs args) {
                Contract.Requires(args != null);
                string attributeValue = args.AttributeValue;
                ICS_Series target = args.Target;

                int intDrawStyle;
                IcsDrawStyle ignoredOut;

                if (int.TryParse(attributeValue, out intDrawStyle) &&
                    IcsDrawStyleInterops.TryConvertFromFdsChartDrawStyleToIcsDrawStyle(intDrawStyle, out ignoredOut))
                {
                    // Despite its name, ignoredOut carries the converted style that is applied
                    // here.
                    target.ChangeDrawStyle(ignoredOut);
                }
            }

            /// <summary>
            /// Unrecognised axis names leave the series axis as it was, because SetAxisHack is
            /// called only when the lookup succeeds.
            /// </summary>
            public static void DispatchOnYAxisAttribute(AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs args) {
                Contract.Requires(args != null);
                string attributeValue = args.AttributeValue;
                ICS_Series target = args.Target;

                AxisType axisType = AxisType.AXIS_RIGHT;

                if (GetAxisEnumFromOnYAxisValue(attributeValue, out axisType)) {
                    target.SetAxisHack(axisType);
                }
            }

            /// <summary>
            /// Maps template Y axis identifiers to AxisType: Y and Y1 both give AXIS_RIGHT, Y2
            /// gives AXIS_LEFT, Y3 gives AXIS_BOTH and Y4 gives AXIS_HIDDEN. For any other value it
            /// returns false and sets the out value to AXIS_RIGHT.
            /// </summary>
            static bool GetAxisEnumFromOnYAxisValue(string onYAxisValue, out AxisType axisEntry) {
                axisEntry = AxisType.AXIS_RIGHT;
                switch (onYAxisValue) {
                    case AxisIndex.Y:
                        axisEntry = AxisType.AXIS_RIGHT;
                        return true;
                    case AxisIndex.Y1:
                        axisEntry = AxisType.AXIS_RIGHT;
                        return true;
                    case AxisIndex.Y2:
                        axisEntry = AxisType.AXIS_LEFT;
                        return true;
                    case AxisIndex.Y3:
                        axisEntry = AxisType.AXIS_BOTH;
                        return true;
                    case AxisIndex.Y4:
                        axisEntry = AxisType.AXIS_HIDDEN;
                        return true;
                    default:
                        return false;
                }
            }

            /// <summary>
            /// Decides whether an incoming end-of-line label attribute should switch the series'
            /// end-of-line label mode off. Nothing happens when the mode already sent to the chart
            /// is None.
            /// </summary>
            public static void DispatchEndOfLineLabelAttribute(AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs args) {
                Contract.Requires(args != null);

                ICS_Series target = args.Target;
                string argsAttributeName = args.AttributeName;

                if (target.EndOfLineLabelsMode.ModeSentToChart == EndOfLineLabelsType.None) {
                    return;
                }

                // Starts as true, but a failed template bool parse short-circuits the condition
                // below to false anyway.
                bool attEndOfLineLabelsAreEnabled = true;

                // The check proceeds in two cases. The first is when the attribute is the quick
                // label attribute itself. The second is when the series' own quick label attribute
                // parses as true, unless the mode has a dynamic position and the incoming
                // attribute is the Position attribute.
                var attEndOfLineLabelsShouldBeChecked =
                    string.Equals(
                        FdsChartConstants.SeriesQuickLabelAttributeName,
                        argsAttributeName,
                        StringComparison.OrdinalIgnoreCase) ||
                    (target.ObjectAttributes.TryGetAttributeValue(
                        FdsChartConstants.SeriesQuickLabelAttributeName,
                        out var attStringFromTemplate) &&
                    FdsChartUtilities.TryParseTemplateBool(attStringFromTemplate, ref attEndOfLineLabelsAreEnabled) &&
                    attEndOfLineLabelsAreEnabled &&
                    (!target.EndOfLineLabelsMode.ModeSentToChart.HasDynamicPosition() ||
                     !string.Equals(
                         SeriesQuickLabelAttribute.Position.GetFdsAttribute(),
                         argsAttributeName,
                         StringComparison.OrdinalIgnoreCase)));

                if (!attEndOfLineLabelsShouldBeChecked) {
                    return;
                }

                var attributeIsFromAnotherEolLabel = false;

                // QuickLabelData gives the attribute name and value pairs that belong to the
                // current mode.
                var quickLabelData = target.EndOfLineLabelsMode.ModeSentToChart.QuickLabelData();

                // When no key matches, FirstOrDefault returns a default pair whose Value is null,
                // so the comparison below is skipped.
                var associatedEolLabelForAttrbute = quickLabelData.FirstOrDefault(
                    kvp => string.Equals(kvp.Key, argsAttributeName, StringComparison.InvariantCultureIgnoreCase)).Value;

                if (associatedEolLabelForAttrbute != null) {
                    attributeIsFromAnotherEolLabel = string.Equals(
                        args.AttributeValue,
                        associatedEolLabelForAttrbute,
                        StringComparison.InvariantCultureIgnoreCase);
                }

                // The mode survives only if the attribute appears in the mode's data with an equal
                // value, ignoring case. Example: if the data holds a key with "1" and the template
                // sends "0" for it, or sends an attribute absent from the data, the mode is set to
                // None.
                if (!attributeIsFromAnotherEolLabel) {
                    target.SetSeriesEndOfLineLabelsMode(EndOfLineLabelsType.None);
                }
            }
        }

        static class PlotAttributeDispatch {
            /// <summary>
            /// Mirrors the series visibility handler: a parsed false sets IsHidden to true, and an
            /// unparseable value leaves IsHidden unchanged.
            /// </summary>
            public static void DispatchPlotVisibleAttribute(AttributeDispatchInfo<ICS_Plot>.DispatchFuncArgs args) {
                ICS_Plot target = args.Target;
                var attributeValue = args.AttributeValue;
                bool fdsChartStateVisiblity = true;

                if (FdsChartUtilities.TryParseTemplateBool(attributeValue, ref fdsChartStateVisiblity)) {
                    target.IsHidden = !fdsChartStateVisiblity;
                }
            }

            /// <summary>
            /// Copies the attribute text to the plot label as is, with no chart-type check such as
            /// the series label handler makes.
            /// </summary>
            public static void DispatchPlotLabelAttribute(AttributeDispatchInfo<ICS_Plot>.DispatchFuncArgs args) {
                ICS_Plot target = args.Target;
                string attributeValue = args.AttributeValue;
                target.Label = attributeValue;
            }
        }

        static class ChartAttributeDispatch {
            /// <summary>
            /// Copies the attribute text to the chart label as is.
            /// </summary>
            public static void DispatchChartLabelAttribute(AttributeDispatchInfo<ICS_Chart>.DispatchFuncArgs args) {
                ICS_Chart target = args.Target;
                string attributeValue = args.AttributeValue;
                target.Label = attributeValue;
            }
        }
    }
}
