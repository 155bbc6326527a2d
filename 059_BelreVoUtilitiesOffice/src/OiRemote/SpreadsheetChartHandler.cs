/*
 * Exposes Excel charts through the interop object model. It lists native charts and matching OLE
 * chart controls across a workbook or one sheet, resolves a single target chart, creates charts
 * from a source range, and edits chart properties and series. The public entry points locate
 * charts through ResolveTargetChart or the sheet walkers, which convert the caller's zero-based
 * indexes into Excel's one-based collection indexes. Editing operations collect applied property
 * names and warnings in a result object. The update and series methods report exceptions as
 * Success=false with the message instead of rethrowing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Charting;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using ChartDetailLevel = BelreVo.Utilities.Office.OiRemote.Excel.Models.ChartDetailLevel;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.CSharp.RuntimeBinder;
using Microsoft.Office.Interop.Excel;
using Binder = Microsoft.CSharp.RuntimeBinder.Binder;

#nullable enable

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Holds one Excel Application object and resolves workbooks, sheets and charts through it on
    /// each call; no sheet or chart is cached between calls.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class SpreadsheetChartHandler : ISpreadsheetChartHandler
    {
        /// <summary>
        /// The Excel application every lookup starts from; it is set once in the constructor and is
        /// never null afterwards.
        /// </summary>
        private readonly Application _excelInteropApp;

        public SpreadsheetChartHandler(Application excelApp)
        {
            // Rejecting a null application here means later calls cannot hit a null reference deep
            // inside interop code.
            _excelInteropApp = excelApp ?? throw new ArgumentNullException(nameof(excelApp));
        }

        /// <summary>
        /// Collects entries from one sheet or from the whole workbook, then narrows them by type
        /// and then by index. Null options are accepted: every filter is then null, so all native
        /// charts and OLE chart controls of the target workbook are returned at the default detail
        /// level. Filters combine with AND; for example Type=Chart with ChartIndex=1 keeps only
        /// ChartInfo entries whose Index is 1.
        /// </summary>
        public List<IWorkbookObject> GetCharts(GetChartsOptions options)
        {
            Workbook workbook = WorkbookHelper.GetTargetWorkbook(_excelInteropApp, options?.WorkbookName);
            ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));
            SheetRef? sheetRef = options?.SheetRef;
            ChartObjectType? type = options?.Type;
            int? chartIndex = options?.ChartIndex;
            // A fresh GetChartsOptions supplies the default Detail when options is null; the other
            // filters were read with ?. and stay null.
            ChartDetailLevel detail = (options ?? new GetChartsOptions()).Detail;
            var foundObjects = new List<IWorkbookObject>();
            if (sheetRef != null)
            {
                Worksheet worksheet = WorksheetHelper.ResolveWorksheet(workbook, sheetRef);
                foundObjects.AddRange(GetChartsAndActiveGraphsFromSheet(worksheet, detail));
            }
            else
            {
                // Without a SheetRef every sheet is walked, including standalone chart sheets, not
                // just worksheets.
                foundObjects.AddRange(GetChartsFromAllSheets(workbook, detail));
            }

            if (type.HasValue)
            {
                // Chart selects ChartInfo entries and OLEObject selects WorkbookOleObject entries;
                // any other enum value matches nothing and empties the list.
                foundObjects = foundObjects.Where(r => (type.Value == ChartObjectType.Chart && r is ChartInfo) ||
                                                       (type.Value == ChartObjectType.OLEObject &&
                                                        r is WorkbookOleObject)).ToList();
            }

            if (chartIndex.HasValue)
            {
                // The index is compared with whichever Index each entry carries, so a native chart
                // and an OLE control with the same number both survive unless Type also filters.
                foundObjects = foundObjects.Where(r => (r is ChartInfo info && info.Index == chartIndex.Value) ||
                                                       (r is WorkbookOleObject obj && obj.Index == chartIndex.Value))
                                           .ToList();
            }

            return foundObjects;
        }

        /// <summary>
        /// Walks workbook.Sheets in order. A chart sheet becomes one ChartInfo, a worksheet
        /// contributes its embedded charts and OLE chart controls, and any other kind of sheet is
        /// skipped.
        /// </summary>
        private static IEnumerable<IWorkbookObject> GetChartsFromAllSheets(Workbook workbook, ChartDetailLevel detail)
        {
            var charts = new List<IWorkbookObject>();

            foreach (object? sheetObj in workbook.Sheets)
            {
                switch (sheetObj)
                {
                    case Chart chart:
                        // A chart sheet's SheetRef carries only its Name, unlike embedded charts,
                        // whose SheetRef also has Index and CodeName.
                        var chartInfo = new ChartInfo(chart: chart,
                                                      new SheetRef { Name = chart.Name },
                                                      detail);
                        charts.Add(chartInfo);
                        break;
                    case Worksheet worksheet:
                        charts.AddRange(GetChartsAndActiveGraphsFromSheet(worksheet, detail));
                        break;
                }
            }

            return charts;
        }

        /// <summary>
        /// Applies a partial ChartInfo to an existing chart: core scalars, title, legend and
        /// Excel-only flags first, then axes, then chart groups. A failure to find the chart
        /// returns at once with its message. Later failures are logged and reported as
        /// Success=false, but properties applied before the failure stay applied and remain listed
        /// in AppliedProperties.
        /// </summary>
        public ChartOperationResult UpdateExcelChart(UpdateExcelChartOptions options)
        {
            var result = new ChartOperationResult();
            Chart chart;

            try
            {
                // Null options pass null for every target, which sends ResolveTargetChart to the
                // active chart.
                chart = ResolveTargetChart(options?.WorkbookName, options?.SheetRef, options?.ChartIndex);
            }
            catch (Exception ex)
            {
                // Resolution errors are returned without being logged, unlike failures while
                // applying properties below.
                result.Success = false;
                result.Error = ex.Message;
                return result;
            }
            
            ChartInfo? info = options?.ChartInfo;

            try
            {
                // isCreate=false is passed through to ApplyChartScalars, marking this as an edit
                // of an existing chart rather than a new one.
                ApplyChartCoreProperties(chart, info, result, false);
                ChartFormattingUtils.ApplyChartAxes(chart,
                                                   info?.Axes,
                                                    ChartFormattingUtils.OfficeAppContext.Excel,
                                                   result.AppliedProperties,
                                                   result.Warnings);
                ChartFormattingUtils.ApplyChartGroups(chart,
                                                      info?.ChartGroups,
                                                      ChartFormattingUtils.OfficeAppContext.Excel,
                                                      result.AppliedProperties,
                                                      result.Warnings);

                result.Success = true;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("UpdateExcelChart failed", ex);
                result.Success = false;
                result.Error = ex.Message;
            }

            return result;
        }
        
        /// <summary>
        /// Edit mode is checked before busy state, so when both hold the caller gets
        /// ExcelEditModeException.
        /// </summary>
        private static void ThrowIfBusyOrInEditMode(ExcelApplication excelApp)
        {
            if (excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode.");
            }

            if (excelApp.AppIsBusy)
            {
                throw new ExcelAppIsBusyException("Excel application must not be busy.");
            }
        }

        /// <summary>
        /// Maps a zero-based chartIndex onto Excel's one-based ChartObjects collection, so index 0
        /// returns the first embedded chart. A COMException from the lookup is rethrown as an
        /// ArgumentException that names the index as the caller gave it.
        /// </summary>
        public static Chart ResolveChart(Worksheet worksheet, int chartIndex)
        {
            try
            {
                // ChartObjects(n) returns object, so the cast to ChartObject is needed to reach
                // its Chart.
                return ((ChartObject)worksheet.ChartObjects(chartIndex + 1)).Chart;
            }
            catch (COMException)
            {
                throw new ArgumentException(
                    $"Chart at index {chartIndex} not found on sheet '{worksheet.Name}'.");
            }
        }

        /// <summary>
        /// Scans each shape on the worksheet. Shapes holding a native chart become ChartInfo. OLE
        /// objects whose progID begins with the fixed chart-control prefix, compared
        /// case-insensitively, become WorkbookOleObject. All entries share one SheetRef built from
        /// the sheet.
        /// </summary>
        private static IEnumerable<IWorkbookObject> GetChartsAndActiveGraphsFromSheet(Worksheet worksheet,
            ChartDetailLevel detail = ChartDetailLevel.Summary)
        {
            var charts = new List<IWorkbookObject>();

            // Worksheet.Index is one-based, so the first sheet is reported with Index 0, matching
            // the zero-based indexes used elsewhere in this class.
            var sheetRef = new SheetRef { Index = worksheet.Index - 1, Name = worksheet.Name, CodeName = worksheet.CodeName };
            foreach (Shape shape in worksheet.Shapes)
            {
                // A failure on one shape is logged and only that shape is skipped, so the
                // remaining charts on the sheet are still returned.
                try
                {
                    // The OLEFormat test runs only for shapes that hold no chart; an exception
                    // from reading it lands in the catch below.
                    if (shape.HasChart == Microsoft.Office.Core.MsoTriState.msoTrue)
                    {
                        var chartInfo =
                            new ChartInfo(chart: shape.Chart,
                                          sheetRef,
                                          detail);
                        charts.Add(chartInfo);
                    }
                    else if (shape.OLEFormat.Object is OLEObject oleObj &&
                             oleObj.progID.StartsWith("FDSCHART.ALVATECChartCtrl",
                                 StringComparison.InvariantCultureIgnoreCase))
                    {
                        var entry = new WorkbookOleObject(oleObj, sheetRef);
                        charts.Add(entry);
                    }
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error("Failed to get chart or activegraph information from shape",
                        ex);
                    // skip charts that fail to load
                }
            }

            return charts;
        }

        /// <summary>
        /// Applies scalar properties, title, legend, the Excel-only field-button and label flags,
        /// then chart area and plot area. Each flag goes through TrySet, and its boolean result
        /// decides whether the flag's camel-case key is added to AppliedProperties.
        /// </summary>
        private static void ApplyChartCoreProperties(
            Chart chart,
            ChartInfo? info,
            ChartOperationResult result,
            bool isCreate)
        {
            // Scalar visual properties
            ChartFormattingUtils.ApplyChartScalars(chart, info, ChartFormattingUtils.OfficeAppContext.Excel, isCreate, null, result.AppliedProperties);

            // Title and legend
            ChartFormattingUtils.ApplyTitle(chart, info.Title, ChartFormattingUtils.OfficeAppContext.Excel, "title", result.AppliedProperties, result.Warnings);
            ChartFormattingUtils.ApplyLegend(chart, info.Legend, ChartFormattingUtils.OfficeAppContext.Excel, "legend", result.AppliedProperties, result.Warnings);

            // Settings specific to Excel
            if (ChartFormattingUtils.TrySet(v => chart.PlotVisibleOnly = v, info.PlotVisibleOnly))
                result.AppliedProperties.Add("plotVisibleOnly");
            // CategoryLabelLevel, SeriesNameLevel and ShowDataLabelsOverMaximum are set through
            // dynamic, so they bind at run time against the COM object instead of through the
            // typed Chart interface.
            if (ChartFormattingUtils.TrySet<int>(v => ((dynamic)chart).CategoryLabelLevel = v, info.CategoryLabelLevel))
                result.AppliedProperties.Add("categoryLabelLevel");
            if (ChartFormattingUtils.TrySet<int>(v => ((dynamic)chart).SeriesNameLevel = v, info.SeriesNameLevel))
                result.AppliedProperties.Add("seriesNameLevel");
            if (ChartFormattingUtils.TrySet(v => chart.ShowAllFieldButtons = v, info.ShowAllFieldButtons))
                result.AppliedProperties.Add("showAllFieldButtons");
            if (ChartFormattingUtils.TrySet(v => chart.ShowAxisFieldButtons = v, info.ShowAxisFieldButtons))
                result.AppliedProperties.Add("showAxisFieldButtons");
            if (ChartFormattingUtils.TrySet<bool>(v => ((dynamic)chart).ShowDataLabelsOverMaximum = v, info.ShowDataLabelsOverMaximum))
                result.AppliedProperties.Add("showDataLabelsOverMaximum");
            if (ChartFormattingUtils.TrySet(v => chart.ShowLegendFieldButtons = v, info.ShowLegendFieldButtons))
                result.AppliedProperties.Add("showLegendFieldButtons");
            if (ChartFormattingUtils.TrySet(v => chart.ShowReportFilterFieldButtons = v, info.ShowReportFilterFieldButtons))
                result.AppliedProperties.Add("showReportFilterFieldButtons");
            if (ChartFormattingUtils.TrySet(v => chart.ShowValueFieldButtons = v, info.ShowValueFieldButtons))
                result.AppliedProperties.Add("showValueFieldButtons");

            // Chart area and plot area are applied last, after the title, legend and flags.
            ChartFormattingUtils.ApplyChartArea(chart, info.ChartArea, "chartArea", result.AppliedProperties);
            ChartFormattingUtils.ApplyPlotArea(chart, info.PlotArea, "plotArea", result.AppliedProperties);
        }

        /// <summary>
        /// Looks up the address with Worksheet.Range and reports a null result as
        /// ExcelRangeInvalidException, with the address in the message.
        /// </summary>
        private static Range ResolveRange(Worksheet worksheet, string rangeAddress)
        {
            Range? range = worksheet.Range[rangeAddress];
            if (range == null)
            {
                throw new ExcelRangeInvalidException(
                    $"Data range '{rangeAddress}' could not be found or is invalid.");
            }
            
            return range;
        }

        /// <summary>
        /// Adds an embedded chart through Shapes.AddChart2, called dynamically with named
        /// arguments. With no position, the chart sits at the source range's top-left corner and is
        /// 300 by 200 points; for example, a range with Left 48 and Top 15 gives a chart at (48,
        /// 15). Style -1 selects the chart type's default style.
        /// </summary>
        private static Chart CreateChartOnSheet(
            Worksheet worksheet,
            Range range,
            int chartType,
            ShapePosition position = null,
            string chartTitle = null)
        {
            // A null Shapes collection fails here with a clear message instead of later inside the
            // dynamic call.
            Shapes? shapes = worksheet.Shapes ?? throw new InvalidOperationException("Failed to access shapes.");
            dynamic newGraphic = ((dynamic)shapes).AddChart2(Style: -1,
                                                  XlChartType: chartType,
                                                  Left: position?.Left ?? range.Left,
                                                  Top: position?.Top ?? range.Top,
                                                  Width: position?.Width ?? 300.0d,
                                                  Height: position?.Height ?? 200.0d,
                                                  NewLayout: true);
            dynamic worksheetChart = newGraphic.Chart;
            // SetSourceData binds the new chart's series to the given range.
            worksheetChart.SetSourceData(range);
            
            // Set a title.
            worksheetChart.HasLegend = true;
            // The legend is always switched on; the title is shown only when chartTitle is
            // non-empty, and its text is set only then.
            worksheetChart.HasTitle = !string.IsNullOrEmpty(chartTitle);
            if (!string.IsNullOrEmpty(chartTitle))
                worksheetChart.ChartTitle.Text = chartTitle;

            // The dynamic chart is converted to the Chart return type here.
            return worksheetChart;
        }

        /// <summary>
        /// Creates a chart from SourceRange, optionally formats it from ChartInfo, and returns a
        /// short ChartInfo read back from Excel with name, type, title and legend. Busy, edit-mode
        /// and sheet-resolution errors propagate directly, and later errors are logged and
        /// rethrown. Formatting warnings go only to the log and are not returned to the caller.
        /// </summary>
        public ChartInfo AddExcelChart(AddExcelChartOptions options)
        {
            ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

            Worksheet worksheet = WorksheetHelper.ResolveTargetSheet(_excelInteropApp,
                                                                     options.WorkbookName,
                                                                     options.SheetRef);
            try
            {
                Range range = WorksheetHelper.ResolveRange(worksheet, options.SourceRange);

                // The chart type enum is passed to AddChart2 as its raw integer value.
                int chartType = (int)options.ChartType;
                Chart chart = CreateChartOnSheet(worksheet, range, chartType, options.Position, options.ChartTitle);

                if (options.ChartInfo != null)
                {
                    var result = new ChartOperationResult();
                    // isCreate: true marks this as the first formatting of a new chart. Series
                    // overrides run before axes and chart groups, against the series that
                    // SetSourceData produced from the range.
                    ApplyChartCoreProperties(chart, options.ChartInfo, result, isCreate: true);
                    ApplyChartSeriesOverrides(chart, options.ChartInfo.Series, result);
                    ChartFormattingUtils.ApplyChartAxes(chart,
                                                       options.ChartInfo.Axes,
                                                        ChartFormattingUtils.OfficeAppContext.Excel,
                                                       result.AppliedProperties, result.Warnings);
                    ChartFormattingUtils.ApplyChartGroups(chart,
                                                          options.ChartInfo.ChartGroups,
                                                          ChartFormattingUtils.OfficeAppContext.Excel,
                                                          result.AppliedProperties,
                                                          result.Warnings);

                    if (result.Warnings.Count > 0)
                    {
                        OfficeLogger.Warn("addExcelChart chartInfo warnings: " + string.Join("; ", result.Warnings));
                    }
                }

                // The returned info is read back from the chart, not copied from options, so it
                // shows what Excel applied. Title text and legend position are null when the chart
                // has no title or no legend.
                var info = new ChartInfo
                {
                    Name = chart.Name,
                    ChartType = ExtendedXlChartTypeExtensions.FromPia(chart.ChartType),
                    Title = new ChartTitleInfo
                    {
                        HasTitle = chart.HasTitle,
                        Text = chart.HasTitle ? chart.ChartTitle?.Text : null
                    },
                    Legend = new ChartLegendInfo
                    {
                        HasLegend = chart.HasLegend,
                        Position = chart.HasLegend ? (XlLegendPosition?)chart.Legend.Position : null
                    }
                };

                return info;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error creating chart:", ex);
                // A bare throw keeps the original exception and stack trace for the caller.
                throw;
            }
        }

        /// <summary>
        /// Adds a series to the target chart and applies the supplied
        /// <see cref="AddSeriesToChartOptions.Series"/> options to it.
        /// </summary>
        public AddSeriesToChartResult AddSeriesToChart(AddSeriesToChartOptions options)
        {
            // Failures of any kind, including a missing Series in options, end in the catch and
            // come back as Success=false.
            var result = new AddSeriesToChartResult();
            try
            {
                // Values must be non-blank, and this is checked before the busy check or any chart
                // lookup.
                if (string.IsNullOrWhiteSpace(options.Series.Values))
                {
                    throw new ArgumentException(
                        "options.series.values is required.", nameof(options));
                }

                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                Chart chart = ResolveTargetChart(options.WorkbookName,
                                                 options.SheetRef,
                                                 options.ChartIndex);

                // Count is read before NewSeries, so it equals the zero-based index the new series
                // receives; a chart with 3 series reports SeriesIndex 3.
                int newSeriesIndex = chart.SeriesCollection().Count;
                Series newSeries = (Series)chart.SeriesCollection().NewSeries();
                // If applying properties throws, the new series has already been added and stays
                // on the chart while Success is false.
                ApplySeriesProperties(newSeries,
                                      options.Series,
                                      result.AppliedProperties,
                                      result.Warnings);

                result.Success = true;
                result.SeriesIndex = newSeriesIndex;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("AddSeriesToChart failed", ex);
                result.Success = false;
                result.Error = ex.Message;
            }

            return result;
        }

        /// <summary>
        /// Patches an existing series identified by zero-based index via
        /// <see cref="UpdateSeriesInChartOptions.SeriesIndex"/>.
        /// </summary>
        public ChartOperationResult UpdateSeriesInChart(UpdateSeriesInChartOptions options)
        {
            var result = new ChartOperationResult();
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                Chart chart = ResolveTargetChart(options.WorkbookName,
                                                 options.SheetRef,
                                                 options.ChartIndex);

                // SeriesIndex is zero-based and checked against the current count before the
                // one-based lookup; with 2 series, 0 and 1 are valid, and index 1 reads item 2.
                int seriesCount = chart.SeriesCollection().Count;
                if (options.SeriesIndex < 0 || options.SeriesIndex >= seriesCount)
                {
                    throw new ArgumentException(
                        $"Series index {options.SeriesIndex} is out of range for the target chart.");
                }

                Series series = (Series)chart.SeriesCollection(options.SeriesIndex + 1);
                ApplySeriesProperties(series, options.Series, result.AppliedProperties, result.Warnings);
                result.Success = true;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("UpdateSeriesInChart failed", ex);
                result.Success = false;
                result.Error = ex.Message;
            }

            return result;
        }

        /// <summary>
        /// Removes a series from a chart. Excel refuses to leave a chart
        /// with zero series, so the last remaining series cannot be deleted.
        /// </summary>
        public ChartOperationResult RemoveSeriesFromChart(RemoveSeriesFromChartOptions options)
        {
            var result = new ChartOperationResult();
            try
            {
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                Chart chart = ResolveTargetChart(options.WorkbookName,
                                                 options.SheetRef,
                                                 options.ChartIndex);

                int seriesCount = chart.SeriesCollection().Count;
                // The last-series check runs before the range check, so on a one-series chart even
                // an out-of-range index reports the last-series error.
                if (seriesCount <= 1)
                {
                    throw new InvalidOperationException(
                        "Cannot remove the last series from a chart. Excel requires at least one series.");
                }

                if (options.SeriesIndex < 0 || options.SeriesIndex >= seriesCount)
                {
                    throw new ArgumentException(
                        $"Series index {options.SeriesIndex} is out of range for the target chart.");
                }

                // The zero-based index is shifted by one for SeriesCollection, so index 0 deletes
                // item 1.
                Series series = (Series)chart.SeriesCollection(options.SeriesIndex + 1);
                series.Delete();
                result.Success = true;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("RemoveSeriesFromChart failed", ex);
                result.Success = false;
                result.Error = ex.Message;
            }

            return result;
        }

        /// <summary>
        /// Resolves the target ALVATEC chart (ActiveGraph OLE object's COM interop object) given the specified parameters.
        /// If `sheetRef` is omitted, the active sheet is searched.
        /// </summary>
        public object ResolveTargetFdsChart(ChartTargetOptions target)
        {
            if (target == null)
            {
                throw new ArgumentNullException(nameof(target));
            }

            Workbook workbook = WorkbookHelper.GetTargetWorkbook(_excelInteropApp, target.WorkbookName);
            if (workbook == null)
            {
                throw new ExcelNoActiveWorkbookException(
                    "No active workbook found. Cannot resolve target ActiveGraph without an active workbook.");
            }

            // A SheetRef with no Index, Name or CodeName counts as absent, so the active sheet is
            // searched instead.
            Worksheet worksheet = (target.SheetRef == null ||
                                   (target.SheetRef.Index == null &&
                                    string.IsNullOrWhiteSpace(target.SheetRef.Name) &&
                                    string.IsNullOrWhiteSpace(target.SheetRef.CodeName)))
                                      ? WorksheetHelper.ResolveActiveSheet(workbook)
                                      : WorksheetHelper.ResolveWorksheet(workbook, target.SheetRef);

            // ChartIndex counts only matching OLE chart controls, in Shapes order, starting at 0;
            // native charts and other shapes do not advance it. For example, with shapes [native
            // chart, control A, picture, control B], index 1 returns control B.
            int wantedIndex = target.ChartIndex ?? 0;
            int foundIndex = -1;
            foreach (Shape shape in worksheet.Shapes)
            {
                OLEObject? oleObj;
                try
                {
                    // A shape whose OLEFormat cannot be read is skipped rather than ending the
                    // search.
                    oleObj = shape.OLEFormat?.Object as OLEObject;
                }
                catch (Exception)
                {
                    continue;
                }

                if (oleObj == null ||
                    oleObj.progID == null ||
                    !oleObj.progID.StartsWith("FDSCHART.ALVATECChartCtrl",
                                              StringComparison.InvariantCultureIgnoreCase))
                {
                    continue;
                }

                foundIndex++;
                if (foundIndex == wantedIndex)
                {
                    // Returns the control's inner object (OLEObject.Object), not the OLEObject
                    // wrapper itself.
                    return oleObj.Object;
                }
            }

            // Reached when the sheet has no more than wantedIndex matching controls, and also for
            // a negative index, which foundIndex (starting at -1 and counting up) can never equal.
            throw new ArgumentException(
                $"No ActiveGraph at chartIndex {wantedIndex} on sheet '{worksheet.Name}'.");
        }
        
        /// <summary>
        /// Resolves the target Native Excel chart (Excel.Chart's COM interop object) given the specified parameters.
        /// If `sheetRef` and `chartIndex` are omitted, the `activeChart` is targeted via `application.activeChart`
        /// </summary>
        /// <exception cref="ArgumentException">Chart index out of range</exception>
        public Chart ResolveTargetChart(string? workbookName, SheetRef sheetRef, int? chartIndex)
        {
            // Uses the same emptiness test as ResolveTargetFdsChart: a SheetRef with nothing set
            // is treated as no SheetRef, since && binds tighter than ||.
            bool isAutoTarget = sheetRef == null ||
                                sheetRef.Index == null &&
                                string.IsNullOrWhiteSpace(sheetRef.Name) &&
                                string.IsNullOrWhiteSpace(sheetRef.CodeName);

            // Falls back to Application.ActiveChart only when there is neither a usable SheetRef
            // nor a chart index. A workbook name on its own is rejected, because the active-chart
            // path takes no workbook into account.
            if (isAutoTarget && !chartIndex.HasValue)
            {
                if (!string.IsNullOrWhiteSpace(workbookName))
                {
                    throw new InvalidOperationException(
                        "workbookName was provided but sheetRef/chartIndex were omitted. " +
                        "Specify both to target a specific chart.");
                }

                Chart? active = _excelInteropApp.ActiveChart;
                if (active == null)
                    throw new InvalidOperationException("No active chart and no sheetRef/chartIndex provided.");
                return active;
            }

            // With an index but no usable SheetRef, null is passed, so WorksheetHelper picks the
            // sheet from workbookName alone. With a SheetRef but no index, the first chart (index
            // 0) is returned.
            Worksheet worksheet = WorksheetHelper.ResolveTargetSheet(_excelInteropApp,
                                                                     workbookName,
                                                                     isAutoTarget ? null : sheetRef);
            return ResolveChart(worksheet, chartIndex ?? 0);
        }

        /// <summary>
        /// Iterates the supplied series entries and patches each one at its
        /// declared zero-based index. Out-of-range indices and <c>action=delete</c>
        /// entries are reported via <see cref="ChartOperationResult.Warnings"/>
        /// rather than failing the entire operation.
        /// </summary>
        private static void ApplyChartSeriesOverrides(
            Chart chart,
            List<ChartSeriesInfo>? seriesList,
            ChartOperationResult result)
        {
            // A null or empty list leaves the chart unchanged.
            if (seriesList == null || seriesList.Count == 0)
                return;

            // Count is read once; the loop only updates existing series, so it does not change
            // during iteration.
            int seriesCount = chart.SeriesCollection().Count;
            foreach (ChartSeriesInfo s in seriesList)
            {
                // Action is compared case-insensitively, so Delete or DELETE entries are skipped
                // with the same warning.
                if (string.Equals(s.Action, "delete", StringComparison.OrdinalIgnoreCase))
                {
                    result.Warnings.Add($"series[{s.Index}]: delete is not supported on addExcelChart; use removeSeriesFromChart. Skipped.");
                    continue;
                }

                // For example, when the source range produced 2 series, entries with index 0 or 1
                // are applied and an entry with index 2 is skipped with a warning.
                if (s.Index < 0 || s.Index >= seriesCount)
                {
                    result.Warnings.Add($"series[{s.Index}]: index is out of range for the {seriesCount} series created from sourceRange. Skipped.");
                    continue;
                }

                Series series = (Series)chart.SeriesCollection(s.Index + 1);
                ApplySeriesProperties(series, s, result.AppliedProperties, result.Warnings);
            }
        }

        /// <summary>
        /// Applies each ChartSeriesInfo field to one series through TrySet, passing the applied
        /// list and the key to record. Categories and XValues both write series.XValues, and
        /// XValues is applied second, so it wins when both are given. Fill, line, marker, leader
        /// lines, data labels and per-point formatting follow the scalar fields.
        /// </summary>
        private static void ApplySeriesProperties(
            Series series,
            ChartSeriesInfo info,
            List<string> applied,
            List<string>? warnings = null)
        {
            ChartFormattingUtils.TrySet(v => series.Values = v, info.Values, applied, "values");
            ChartFormattingUtils.TrySet(v => series.XValues = v, info.Categories, applied, "categories");
            ChartFormattingUtils.TrySet(v => series.XValues = v, info.XValues, applied, "xValues");
            ChartFormattingUtils.TrySet(v => series.BubbleSizes = v, info.BubbleSizes, applied, "bubbleSizes");
            ChartFormattingUtils.TrySet(v => series.Name = v, info.Name, applied, "name");
            // ChartType is skipped while it is unknown; otherwise its integer value is set through
            // dynamic.
            if (info.ChartType != ExtendedXlChartType.unknown)
                ChartFormattingUtils.TrySet((int v) => ((dynamic)series).ChartType = v, (int?)info.ChartType, applied, "chartType");
            ChartFormattingUtils.TrySet((XlAxisGroup v) => series.AxisGroup = v, info.AxisGroup, applied, "axisGroup");
            ChartFormattingUtils.TrySet(v => series.PlotOrder = v, info.PlotOrder, applied, "plotOrder");
            ChartFormattingUtils.TrySet(v => series.Smooth = v, info.Smooth, applied, "smooth");
            ChartFormattingUtils.TrySet(v => series.Explosion = v, info.Explosion, applied, "explosion");
            ChartFormattingUtils.TrySet(v => series.InvertIfNegative = v, info.InvertIfNegative, applied, "invertIfNegative");
            ChartFormattingUtils.TrySet(v => series.HasLeaderLines = v, info.HasLeaderLines, applied, "hasLeaderLines");

            // Nested Fill / Line / Marker / LeaderLines
            ChartFormattingUtils.ApplyFill(series.Format.Fill, info.Fill, "fill", applied);
            ChartFormattingUtils.ApplyLine(series.Format.Line, info.Line, "line", applied);
            ChartFormattingUtils.ApplyMarker(series, info.Marker, ChartFormattingUtils.OfficeAppContext.Excel, "marker", applied);
            // Leader-line formatting first turns HasLeaderLines on unless the caller set it
            // explicitly, and that switch is not recorded in applied. Exceptions from the
            // leader-line formatting are swallowed, so the rest of the series is still applied.
            if (info.LeaderLines != null)
            {
                if (info.HasLeaderLines is null) ChartFormattingUtils.TrySet(v => series.HasLeaderLines = v, (bool?)true);
                try { ChartFormattingUtils.ApplyLine(series.LeaderLines.Format.Line, info.LeaderLines, "leaderLines", applied); } catch (Exception) { }
            }

            ChartFormattingUtils.TrySet(v => series.HasDataLabels = v, info.HasDataLabels, applied, "hasDataLabels");
            // Supplying DataLabels turns HasDataLabels on, even when hasDataLabels was set to
            // false just above.
            if (info.DataLabels != null)
            {
                series.HasDataLabels = true;
                ChartFormattingUtils.ApplyDataLabel((DataLabels)series.DataLabels(),
                                                    info.DataLabels,
                                                    ChartFormattingUtils.OfficeAppContext.Excel,
                                                    "dataLabels",
                                                    applied,
                                                    warnings);
            }

            // Per-point formatting
            ChartFormattingUtils.ApplyPoints(series, info.Points, ChartFormattingUtils.OfficeAppContext.Excel, applied, null, warnings);
        }
    }
}
