using Microsoft.Office.Core;
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using XlAxisType = Microsoft.Office.Interop.Excel.XlAxisType;
using XlMarkerStyle = Microsoft.Office.Interop.Excel.XlMarkerStyle;

namespace BelreVo.Utilities.Office.OiRemote.Charting {
    internal static partial class ChartFormattingUtils {

        #region Apply Functions
        /// <summary>
        /// Applies the specified chart axis info to the given axis
        /// </summary>
        /// <param name="axis">The axis to update.</param>
        /// <param name="info">The info for the axis we want.</param>
        internal static void ApplyAxis(dynamic axis, ChartAxisInfo info) {
            // Only the names in ModifiedProperties get applied; an empty list leaves the axis
            // alone, and a name with no matching case throws.
            ProcessPropertyList((object)axis, info, ApplyAxis);
        }

        /// <summary>
        /// Applies the specified axis info to the given axis.
        /// </summary>
        /// <param name="axis">The axis to apply.</param>
        /// <param name="info">The axis info we want to apply to the axis.</param>
        /// <param name="properties">The properties that we update.</param>
        internal static void ApplyAxis(dynamic axis, ChartAxisInfo info, List<string> properties) {
            foreach(string prop in properties) {
                switch(prop) {
                    case nameof(ChartAxisInfo.AxisLine):
                        ApplyLine(axis.Format.Line, info.AxisLine);
                        break;
                    case nameof(ChartAxisInfo.AxisTitle):
                        ApplyFont(axis.AxisTitle.Font, info.TitleFont);
                        break;
                    case nameof(ChartAxisInfo.TickLabelFont):
                        ApplyFont(axis.TickLabels.Font, info.TickLabelFont);
                        break;
                    case nameof(ChartAxisInfo.HasMajorGridlines):
                        // The gridline flag is written before the gridline format is touched,
                        // because MajorGridlines is reached through the same axis right after
                        // when the flag is set.
                        axis.HasMajorGridlines = info.HasMajorGridlines;
                        if (info.HasMajorGridlines) {
                            ApplyLine(axis.MajorGridlines.Format.Line, info.MajorGridLine);
                        }
                        break;
                    case nameof(ChartAxisInfo.HasMinorGridlines):
                        // Same ordering as the major gridlines: the flag goes first, and the minor
                        // gridline line is formatted straight after it when the flag is set.
                        axis.HasMinorGridlines = info.HasMinorGridlines;
                        if (info.HasMinorGridlines) {
                            ApplyLine(axis.MinorGridlines.Format.Line, info.MinorGridLine);
                        }
                        break;
                    default:
                        // Each overload accepts only the names it has a case for, so a property
                        // added to the info type has to get a case here as well or applying it
                        // throws.
                        throw new Exception("Unrecognized property sent");
                }
            }
        }

        /// <summary>
        /// Applies the chart fill info to the given chart's ChartArea Interior property.
        /// </summary>
        /// <param name="chart">The active Excel chart to update.</param>
        /// <param name="info">The chart fill info we want to apply.</param>
        internal static void ApplyChartInteriorFill(dynamic chart, ChartFillInfo info) {
            ProcessPropertyList((object)chart, info, ApplyChartInteriorFill);
        }

        /// <summary>
        /// Only apply the given properties of the chart fill info to the chart.
        /// </summary>
        /// <param name="chart">The active chart.</param>
        /// <param name="info">Our info we want to apply.</param>
        /// <param name="properties">The properties of the info we want to apply to the fill.</param>
        internal static void ApplyChartInteriorFill(dynamic chart, ChartFillInfo info, List<string> properties) {
            foreach(string prop in properties) {
                switch(prop) {
                    case nameof(ChartFillInfo.Fill):
                        // Only the fill's BackColor reaches the chart area interior colour; no
                        // other fill setting is copied.
                        chart.ChartArea.Interior.Color = info.Fill.BackColor;
                        break;
                    default:
                        throw new Exception("Unrecognized property sent");
                }
            }
        }

        /// <summary>
        /// Applies the specified line info to the given chart
        /// </summary>
        /// <param name="chart">The chart to update.</param>
        /// <param name="info">The info for the lined we want.</param>
        internal static void ApplyChartLines(dynamic chart, ChartLineInfo info) {
            ProcessPropertyList((object)chart, info, ApplyChartLines);
        }

        /// <summary>
        /// Applies the specified chart line info to the given chart.
        /// </summary>
        /// <param name="chart">The chart to apply.</param>
        /// <param name="info">The line info we want to apply to the chart.</param>
        /// <param name="properties">The properties that we update.</param>
        internal static void ApplyChartLines(dynamic chart, ChartLineInfo info, List<string> properties) {
            foreach(string prop in properties) {
                switch(prop) {
                    case nameof(ChartLineInfo.Line):
                        ApplyLine(chart.PlotArea.Format.Line, info);
                        break;
                    default:
                        throw new Exception("Unrecognized property sent");
                }
            }
        }

        /// <summary>
        /// Applies the specified text properties of the chart info to the chart.
        /// </summary>
        /// <param name="chart">The chart to apply.</param>
        /// <param name="info">The text info we want to apply to the chart.</param>
        internal static void ApplyChartText(dynamic chart, ChartTextInfo info) {
            // Zero or a negative size counts as unset and leaves the current font size in place.
            if (info.FontSize > 0) {
                chart.ChartArea.Font.Size = info.FontSize;
            }

            // Bold and italic are only ever switched on here, never off; a false value leaves the
            // chart's current setting untouched.
            if (info.FontBold) {
                chart.ChartArea.Font.Bold = info.FontBold;
            }

            if (info.FontItalic) {
                chart.ChartArea.Font.Italic = info.FontItalic;
            }
        }

        /// <summary>
        /// Applies the line to the series, using the given series index to help determine
        /// if it should use the current series or a new series to apply the properties.
        /// </summary>
        /// <param name="series">The series to apply.</param>
        /// <param name="info">The series line info we want.</param>
        /// <param name="seriesIndex">The series index from the enumeration.</param>
        internal static void ApplyChartSeriesLine(dynamic series, ChartSeriesLineInfo info, int seriesIndex) {
            // The lambda captures seriesIndex so the three-argument callback that
            // ProcessPropertyList expects can still pass the index on.
            ProcessPropertyList((object)series, info, (dynamic a, ChartSeriesLineInfo i, List<string> l) => ApplyChartSeriesLine(a, i, l, seriesIndex));
        }

        /// <summary>
        /// Applies the specified chart series line properties to the given chart series.
        /// </summary>
        /// <param name="series">The series to apply.</param>
        /// <param name="info">The line properties we want to apply to the series.</param>
        /// <param name="properties">The properties that we update.</param>
        /// <param name="seriesIndex">The index of the series in the current series we are looping through.</param>
        internal static void ApplyChartSeriesLine(dynamic series, ChartSeriesLineInfo info, List<string> properties, int seriesIndex) {

            // Series are fetched by index before any NewSeries call, so series[seriesIndex] must
            // already resolve; a new series is added only when the index is past both the saved
            // series lines and the chart's series count.
            var seriesToApply = series[seriesIndex];
            if (seriesIndex >= info.SeriesLines.Count && seriesIndex >= series.Count) {
                series.NewSeries();
                // After NewSeries the code reads seriesIndex + 1, one position past the index
                // tested, while the saved line values still come from SeriesLines[seriesIndex].
                seriesToApply = series[seriesIndex + 1];
            }

            foreach(string prop in properties) {
                switch(prop) {
                    case nameof(ChartSeriesLineInfo.SeriesLines):
                        // The four line properties are read from SeriesLines[seriesIndex], so
                        // every index passed in has to be within the saved list or this throws.
                        seriesToApply.Format.Line.DashStyle = info.SeriesLines[seriesIndex].DashStyle;
                        seriesToApply.Format.Line.Weight = info.SeriesLines[seriesIndex].Weight;
                        seriesToApply.Format.Line.Visible = info.SeriesLines[seriesIndex].Visible;
                        seriesToApply.Format.Line.ForeColor.RGB = info.SeriesLines[seriesIndex].ForeColor;
                        break;
                    default:
                        throw new Exception("Unrecognized property sent");
                }
            }
        }


        /// <summary>
        /// Applies the specified chart series marker properties to the given chart series.
        /// </summary>
        /// <param name="series">The series to apply.</param>
        /// <param name="info">The marker properties we want to apply to the series.</param>
        internal static void ApplyChartSeriesMarkerInfo(dynamic series, ChartSeriesMarkerInfo info) {

            // The marker style is set before anything else, because the size and colours below
            // depend on the chosen style.
            series.MarkerStyle = info.MarkerStyle;

            // we don't want to add extra foremats if the marker style is none
            if (info.MarkerStyle == XlMarkerStyle.xlMarkerStyleNone) {
                return;
            }

            series.MarkerSize = info.MarkerSize;
            
            // only apply non-default colors, as Excel throws an exception
            // if you apply a different type of marker, and then the default colors
            if (info.ForegroundColor != System.Drawing.Color.Empty.ToArgb()) {
                series.MarkerForegroundColor = info.ForegroundColor;
            }

            if (info.BackgroundColor != System.Drawing.Color.Empty.ToArgb()) {
                series.MarkerBackgroundColor = info.BackgroundColor;
            }

        }

        /// <summary>
        /// Applies the specified series text info to the series.
        /// </summary>
        /// <param name="series">The chart series to apply the text to.</param>
        /// <param name="info">The text info of the series we want to apply.</param>
        /// <param name="seriesIndex">The current series index, used to determine if we are applying to the correct point.</param>
        internal static void ApplyChartSeriesText(dynamic series, ChartSeriesInfo info, int seriesIndex) {
            // The target is offset by RelativePointIndex before ProcessPropertyList runs, so the
            // later overload receives the single indexed item and not the whole collection.
            series = series[info.RelativePointIndex + seriesIndex];
            ProcessPropertyList((object)series, info, ApplyChartSeriesText);
        }

        /// <summary>
        /// Applies the specified properties of the series text to the specified chart series.
        /// </summary>
        /// <param name="series">The chart point to apply the text to.</param>
        /// <param name="info">The info of the point we want to apply.</param>
        /// <param name="properties">The properties of the text info we want to apply.</param>
        internal static void ApplyChartSeriesText(dynamic series, ChartSeriesInfo info, List<string> properties) {

            // A scale of -1 is skipped here, and so is a scale whose IsAuto flag is anything other
            // than msoFalse; a fixed bound is applied even when MinimumScale is absent from the
            // modified list.
            if (info.MinimumScale != -1 && info.MinimumScaleIsAuto == MsoTriState.msoFalse) {
                series.Parent.Axes(XlAxisType.xlCategory).MinimumScale = info.MinimumScale;
            }

            // Same rule as the minimum: a set bound with IsAuto msoFalse is written before the
            // property loop, and a later MaximumScale entry in the list writes it a second time.
            if (info.MaximumScale != -1 && info.MaximumScaleIsAuto == MsoTriState.msoFalse) {
                series.Parent.Axes(XlAxisType.xlCategory).MaximumScale = info.MaximumScale;
            }

            foreach (string prop in properties) {
                switch (prop) {
                    case nameof(ChartSeriesInfo.FontInfo):
                        series.Format.TextFrame2.TextRange.Font.Name = info.FontInfo.FontFamily;
                        series.Format.TextFrame2.TextRange.Font.Size = info.FontInfo.FontSize;
                        series.Format.TextFrame2.TextRange.Font.Bold = info.FontInfo.FontBold == 1 ? MsoTriState.msoTrue : MsoTriState.msoFalse;
                        series.Format.TextFrame2.TextRange.Font.Italic = info.FontInfo.FontItalic == 1 ? MsoTriState.msoTrue : MsoTriState.msoFalse;
                        // underline styles are XlUnderlineStyle enum for desktop, and MsoTextUnderlineType in COI
                        if (info.FontInfo.FontUnderline == 0) {
                            // null value, no underline
                            series.Format.TextFrame2.TextRange.Font.UnderlineStyle = MsoTextUnderlineType.msoNoUnderline;
                        } else {
                            // single (stored value is 2), or double (4)
                            series.Format.TextFrame2.TextRange.Font.UnderlineStyle = info.FontInfo.FontUnderline;
                        }
                        // The font fill is made visible before its colour is set.
                        series.Format.TextFrame2.TextRange.Font.Fill.Visible = MsoTriState.msoTrue;
                        series.Format.TextFrame2.TextRange.Font.Fill.ForeColor.RGB = info.FontInfo.FontColor;
                        break;
                    case nameof(ChartSeriesInfo.LabelOffset):
                        series.LabelOffset = info.LabelOffset;
                        break;
                    case nameof(ChartSeriesInfo.MajorGridline):
                        series.Parent.Axes(XlAxisType.xlValue).MajorGridlines = info.MajorGridline;
                        break;
                    case nameof(ChartSeriesInfo.MajorTickLabel):
                        series.Parent.Axes(XlAxisType.xlCategory).MajorTickLabel = info.MajorTickLabel;
                        break;
                    case nameof(ChartSeriesInfo.MaximumScale):
                        series.Parent.Axes(XlAxisType.xlCategory).MaximumScale = info.MaximumScale;
                        break;
                    case nameof(ChartSeriesInfo.MaximumScaleIsAuto):
                        // The MsoTriState is turned into a bool, so msoTrue becomes true and every
                        // other state becomes false.
                        series.Parent.Axes(XlAxisType.xlCategory).MaximumScaleIsAuto = info.MaximumScaleIsAuto == MsoTriState.msoTrue;
                        break;
                    case nameof(ChartSeriesInfo.MinimumScale):
                        series.Parent.Axes(XlAxisType.xlCategory).MinimumScale = info.MinimumScale;
                        break;
                    case nameof(ChartSeriesInfo.MinimumScaleIsAuto):
                        series.Parent.Axes(XlAxisType.xlCategory).MinimumScaleIsAuto = info.MinimumScaleIsAuto == MsoTriState.msoTrue;
                        break;
                    case nameof(ChartSeriesInfo.MinorGridline):
                        series.Parent.Axes(XlAxisType.xlValue).MinorGridlines = info.MinorGridline;
                        break;
                    case nameof(ChartSeriesInfo.MinorTickLabel):
                        series.Parent.Axes(XlAxisType.xlCategory).MinorTickLabel = info.MinorTickLabel;
                        break;
                    default:
                        throw new Exception("Unrecognized property sent");
                }
            }
        }
        #endregion Apply Functions

        #region Processing Functions
        /// <summary>
        /// Processes the dynamic chart info's collection of modifed properties.
        /// </summary>
        /// <param name="toApply">The active object to apply to.</param>
        /// <param name="info">The info object containing the list of properties we need.</param>
        /// <param name="delegateToCallBack">The delegate function to call after we are finished.</param>
        private static void ProcessPropertyList<T>(dynamic toApply, T info, Action<dynamic, T, List<string>> delegateToCallBack) {
            List<string> properties = new List<string>();
            // ModifiedProperties is read dynamically and copied into a new list, so the callback
            // gets a List<string> whatever collection type the info exposes.
            foreach(string prop in ((dynamic)info).ModifiedProperties) {
                properties.Add(prop);
            }
            delegateToCallBack(toApply, info, properties);
        }
        #endregion
    }
}
