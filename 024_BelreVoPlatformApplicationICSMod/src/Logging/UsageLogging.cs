/*
 * Turns chart, series and startup-preference state into named usage-log events, each built lazily
 * as an anonymous object and handed to LogUsageUtilities.TryLogAsJsonValue under
 * LoggingConstants.UsageLogging. LogStartupItems fans one ControllerStateWrapper out to seven
 * private loggers, while LogChartTabsStrip and LogChartLoad are called on their own with a tab
 * count or a loaded chart. LogChartLoad shares one static set of file paths across all calls, so
 * whether a file counts as already opened depends on every earlier load in the process. The series
 * helpers walk up the parent chain to the owning chart, and a nested comparer defines benchmark
 * identity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.PriceChart;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Logging
{
    /// <summary>
    /// Stateless apart from the static _filesOpened set; every member is static, so callers never
    /// create an instance to log.
    /// </summary>
    public class UsageLogging
    {
        /// <summary>
        /// Walks up the ownership chain: a comp series sits one level deeper (comp, then its parent
        /// series, then plot, then chart), while any other series goes straight from its Parent
        /// plot to the chart. Any break in the chain, such as a parent of an unexpected type,
        /// yields null through the null-conditional casts, and a null series throws on
        /// series.Parent and is caught, so callers get null rather than an exception.
        /// </summary>
        public static ICS_Chart GetSeriesChartParent(ICS_Series series)
        {
            try
            {
                if (series is ICS_CompSeries)
                {
                    return (((series as ICS_CompSeries).Parent as ICS_Series)?.Parent as ICS_Plot)?.ChartParent;
                }
                return (series.Parent as ICS_Plot)?.ChartParent;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns an empty string instead of null when no chart is found, so the result can go
        /// into a log field as is.
        /// </summary>
        public static string GetSeriesChartParentType(ICS_Series series)
        {
            return GetSeriesChartParent(series)?.ChartTypeBehaviorKey ?? "";
        }

        /// <summary>
        /// Empty string when either the chart or its document info is missing, so callers need no
        /// null check.
        /// </summary>
        public static string GetSeriesChartParentPath(ICS_Series series)
        {
            ICS_Chart chartParent = GetSeriesChartParent(series);
            return chartParent?.ChartDocumentInfo?.GuiFilePathInfo.ToString() ?? "";
        }

        /// <summary>
        /// Holds the signature-qualified path of every chart file logged by LogChartLoad in this
        /// process; entries are only added, so a second load of the same path reports
        /// FileAlreadyOpened as true.
        /// </summary>
        private static readonly HashSet<string> _filesOpened = new HashSet<string>();

        private static void LogDisplaySystem(ControllerStateWrapper wrapper)
        {
            // The payload is built inside a lambda, so the wrapper is read only when
            // TryLogAsJsonValue invokes it; the Y-axis position is logged as its ToString text.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StartupDisplayAndSystem", () =>
                new
                {
                    ShowGap = wrapper.ShowGap,
                    OpenLHPByDefault = wrapper.OpenLHPByDefault,
                    ShowGraphsInTab = wrapper.ShowGraphsInTab,
                    PromptToSave = wrapper.PromptToSave,
                    SnapToSeries = wrapper.SnapDrawingToolsToSeries,
                    CreateNewTabWhenActiveIsLocked = wrapper.CreateNewTabWhenActiveIsLocked,
                    OpenUserDefaultChartOnStartup = wrapper.OpenUserDefaultChartOnStartup,
                    PeriodButtonAutoResumesAtLatestDate = wrapper.PeriodButtonResetsEndDateToLatest,
                    YAxisLocation = wrapper.PrimaryYAxisPosition.ToString()
                });
        }

        private static void LogIndicatorParameters(ControllerStateWrapper wrapper)
        {
            // Copies each indicator default across under its own key; the names on the left are
            // the payload's keys, so renaming one changes the logged record's shape.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StartupIndicatorParameters", () =>
                new
                {
                    MovingAverage1 = wrapper.MovingAverage1,
                    MovingAverage2 = wrapper.MovingAverage2,
                    MovingAverage3 = wrapper.MovingAverage3,
                    VolumeMovingAverage = wrapper.VolumeMovingAverage,
                    ExponentialMovingAverage1 = wrapper.ExponentialMovingAverage1,
                    ExponentialMovingAverage2 = wrapper.ExponentialMovingAverage2,
                    ExponentialMovingAverage3 = wrapper.ExponentialMovingAverage3,
                    NetShares = wrapper.NetShares,
                    ADXSmoothing = wrapper.ADXSmoothing,
                    BollingerWindowPeriods = wrapper.BollingerWindowPeriods,
                    MACDShorter = wrapper.MACDShorter,
                    MACDLonger = wrapper.MACDLonger,
                    MACDSignal = wrapper.MACDSignal,
                    PriceROC = wrapper.PriceROC,
                    RelativeStrengthIndex = wrapper.RelativeStrengthIndex,
                    StochOcilK = wrapper.StochOcilK,
                    StochOcilD = wrapper.StochOcilD,
                    StochOcilKSlowing = wrapper.StochOcilKSlowing,
                    WilliamsR = wrapper.WilliamsR,
                    MoneyFlow = wrapper.MoneyFlow,
                    BollingerStdDevs = wrapper.BollingerStdDevs
                });
        }

        /// <summary>
        /// Logs only the Mode of the active chart size and style set, as text, not the full
        /// objects.
        /// </summary>
        private static void LogPrintExport(ControllerStateWrapper wrapper)
        {
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StartupPrintExport", () =>
                new
                {
                    ChartSize = wrapper.ActiveChartSize.Mode.ToString(),
                    ChartStyle = wrapper.ActiveChartStyleset.Mode.ToString()
                });
        }

        private static void LogPriceOptions(ControllerStateWrapper wrapper)
        {
            // The raw DrawStyle value is cast to DrawStyle so ToString gives that type's text
            // rather than a bare number.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StartupPriceOptions", () =>
                new
                {
                    SplitAdjustment = wrapper.SplitAdjustment.ToString(),
                    Spinoff = wrapper.Spinoff,
                    SeriesColors = wrapper.SeriesColors,
                    SeriesType = ((DrawStyle)wrapper.DrawStyle).ToString()
                });
        }

        private static void LogMiscItems(ControllerStateWrapper wrapper)
        {
            // The flag is derived from the same path that is logged next, so an empty path gives
            // false alongside the path's empty text.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StartupMisc", () =>
                new
                {
                    UsingAFileForIDList = !FilePathInfo.IsPathEmpty(wrapper.InitialChartlistPath),
                    IDFilePath = wrapper.InitialChartlistPath.ToString()
                });
        }

        private static void LogPCM(ControllerStateWrapper wrapper)
        {
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StartupPCM", () =>
                new
                {
                    TopPanelOpen = wrapper.DoesUserWantTopPanelOpen
                });
        }

        /// <summary>
        /// Public and not part of LogStartupItems: the caller supplies the tab count directly, with
        /// no wrapper involved.
        /// </summary>
        public static void LogChartTabsStrip(int count)
        {
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StartupChartsTabStrip", () =>
            new
            {
                ChartCount = count
            });
        }

        private static void LogStyleset(ControllerStateWrapper wrapper)
        {
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StartupStyleset", () =>
                new
                {
                    StylesetName = wrapper.Styleset.ToString()
                });
        }

        /// <summary>
        /// Each call logs a separate event with its own name, so the order here only decides the
        /// order the seven events are emitted; none depends on another.
        /// </summary>
        public static void LogStartupItems(ControllerStateWrapper wrapper)
        {
            LogDisplaySystem(wrapper);
            LogIndicatorParameters(wrapper);
            LogPrintExport(wrapper);
            LogPriceOptions(wrapper);
            LogMiscItems(wrapper);
            LogPCM(wrapper);
            LogStyleset(wrapper);
        }

        /// <summary>
        /// Builds the largest event, a snapshot of one chart's structure, contents and settings;
        /// the whole body runs inside the lambda passed to TryLogAsJsonValue.
        /// </summary>
        public static void LogChartLoad(ICS_Chart chart)
        {
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "ChartLoad", () =>
            {
                // Charts with no file path return null instead of a payload, and in that case the
                // path is never added to _filesOpened.
                if (FilePathInfo.IsPathEmpty(chart.ChartDocumentInfo.GuiFilePathInfo))
                    return null;
                // The path is read first and then added, so the first load of a path logs false
                // and later loads log true.
                string filepath = chart.ChartDocumentInfo.GuiFilePathInfo.ToStringWithSignature();
                bool fileAlreadyOpened = _filesOpened.Contains(filepath);
                if (!fileAlreadyOpened)
                    _filesOpened.Add(filepath);

                // GetServiceOrThrow means a chart whose service provider lacks an
                // IStaticResourceManager throws here instead of logging a partial record.
                var staticResources = chart.State.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>();
                // The annotation list's values are collections, flattened and passed through
                // Distinct so an annotation listed under more than one key counts once; the query
                // is deferred and runs again for each of the three uses below.
                var uniqueAnnotations = chart.GetAnnotationList().Values.SelectMany(annot => annot).Distinct();
                var annotationNames = uniqueAnnotations.Select(annot => annot.AnnotName).ToArray();
                var numAnnotations = uniqueAnnotations.Count();
                // An annotation counts as modified when its selection differs from a fresh
                // SelectedAnnotation with the same ID and an empty list.
                var numModifiedAnnotations = uniqueAnnotations.Count(annot => !annot.selectedAnnot.Equals(new SelectedAnnotation(annot.AnnotID, new List<string>(), staticResources)));

                // Only a PriceChartIdentifierManager supplies benchmarks; any other manager gives
                // an empty sequence, so both benchmark counts are zero.
                var benchmarks = chart.IDManager is PriceChartIdentifierManager manager ? manager.GetComparisonBenchmarks() : Enumerable.Empty<BenchmarkIdentifierInfo>();
                var dynamicBenchmarksCount = benchmarks.Count(benchmark => benchmark.IsDynamic);
                // Static count is the total minus the dynamic ones, e.g. 5 benchmarks with 2
                // dynamic gives 3 static.
                var staticBenchmarksCount = benchmarks.Count() - dynamicBenchmarksCount;
                var primaryComparisonCount = chart.IDManager.PrimaryIdentifiersState.Identifiers.Count();
                // Spread charts always report zero non-primary comparisons without querying the
                // manager.
                var nonPrimaryComparisonCount = (chart is ICS_SpreadChart) ? 0 : chart.IDManager.NonPrimaryGraphedIdentifiers.Count();

                var chartStartDate = chart.StartDate.GetFqlCompliantString();
                var chartEndDate = chart.EndDate.GetFqlCompliantString();
                // Same expression as primaryComparisonCount, so the two logged fields hold equal
                // values.
                var idCount = chart.IDManager.PrimaryIdentifiersState.Identifiers.Count();
                var chartType = chart.ChartTypeBehaviorKey;
                var chartFrequency = chart.Frequency.ShortDisplayDescription;
                var plotsCount = chart.Plots.Count;
                // Drawing series are excluded here and in most series fields below, so drawing
                // tools do not inflate the series counts.
                var seriesCount = chart.SeriesObjects.Count(series => !(series is DrawingSeries));
                // Counts comp series across all plots, not SeriesObjects, and only those not
                // synchronized with the primary.
                var compSeriesCount = chart.Plots.SelectMany(plot => plot.Series).Where(series => series is ICS_CompSeries).Cast<ICS_CompSeries>().Count(comp => !comp.IsSynchronizedWithPrimary);
                var graphAll = chart.GetIsGraphAllMode();
                var chartFilePath = chart.ChartDocumentInfo.GuiFilePathInfo.ToString();
                var chartName = chart.Name;
                // A count, not a flag: the number of non-drawing series whose frequency
                // description is anything other than the literal "Chart Frequency".
                var showAllSeriesInOwnFrequency = chart.SeriesObjects.Where(series => !(series is DrawingSeries)).Count(series => series.Frequency.DisplayDescription.CompareTo("Chart Frequency") != 0);

                var statsDisplayMode = chart.StatsDisplayMode.ToString();
                var whichStats = "";
                // When the stats mode text is "None", WhichStats stays empty; otherwise it names
                // which of the two stat sets is shown.
                if (statsDisplayMode != "None")
                {
                    whichStats = chart.FDSStatsSeriesPropertyInfo.ShowCustomStats ? "ShowCustomStats" : "ShowBelreVoDefaultStats";
                }

                var endOfLineLabelsMode = chart.EndOfLineLabelsMode.ToString();
                // seriesToLogPrettyized comes from chart.SeriesObjects and seriesWithAllParents
                // from every plot's Series; the fields below draw on one source or the other, so
                // they can list different series.
                var seriesToLogPrettyized = chart.SeriesObjects.Where(series => !(series is DrawingSeries)).ToArray();
                var seriesWithAllParents = chart.Plots.SelectMany(plot => plot.Series).Where(series => !(series is DrawingSeries)).ToArray();
                // A series whose id is exactly "ICS Series" goes to seriesStudies below, every
                // other one goes here, so each non-drawing series lands in exactly one of the two
                // arrays.
                var seriesPrices = seriesToLogPrettyized.Where(series => series.GetSeriesId().CompareTo("ICS Series") != 0).Select(series => series.Description).ToArray();
                var seriesStudies = seriesToLogPrettyized.Where(series => series.GetSeriesId().CompareTo("ICS Series") == 0).Select(series => series.Description).ToArray();

                var seriesWithParentNames = seriesWithAllParents.Select(series => series.Name).ToArray();
                var seriesEndOfLineLabelsModes = seriesWithAllParents.Select(series => series.EndOfLineLabelsMode.ModeSentToChart.ToString()).ToArray();
                // These per-plot arrays share the order of chart.Plots, so index i in
                // SeriesParents, SeriesParentModes and the three index arrays all describe the
                // same plot.
                var seriesParents = chart.Plots.Select(plot => plot.Name).ToArray();

                var seriesParentMode = chart.Plots.Select(plot => plot.EffectiveDataModeInfo.DataModeSelection.ToString()).ToArray();

                var seriesParentIndexMode = chart.Plots.Select(plot => plot.EffectiveDataModeInfo.IndexInfo.ValueType.ToString()).ToArray();
                var seriesParentIndexFixedValue = chart.Plots.Select(plot => plot.EffectiveDataModeInfo.IndexInfo.Value.ToString()).ToArray();
                var seriesParentIndexFixedValueStartDate = chart.Plots.Select(plot => plot.EffectiveDataModeInfo.IndexInfo.GetContextStartDate().ToString()).ToArray();

                // Filtered to plots whose mode text is "Relative", so these two arrays line up
                // with each other but not with the unfiltered per-plot arrays above.
                var seriesParentRelativeMode = chart.Plots.Where(plot => plot.EffectiveDataModeInfo.DataModeSelection.ToString().CompareTo("Relative") == 0).Select(plot => plot.Name).ToArray();
                var seriesParentRelativeModeVal = chart.Plots.Where(plot => plot.EffectiveDataModeInfo.DataModeSelection.ToString().CompareTo("Relative") == 0).Select(plot => plot.EffectiveDataModeInfo.RelativeInfo.ValueType.ToString()).ToArray();

                var seriesNames = seriesToLogPrettyized.Select(series => series.Name).ToArray();
                var primarySeriesIdentifiers = chart.IDManager.PrimaryIdentifiersState.ActiveIdentifiers.ToArray();

                // Unlike the arrays above, this keeps only drawing series and logs each one's tool
                // type from its menu info.
                var drawingObjects = chart.Plots.SelectMany(plot => plot.Series).Where(series => series is DrawingSeries).Select(series => series.GetMenuInfo().DrawingToolType.ToString()).ToArray();
                // drawingObjectNames and compSeriesNames below are the same array as seriesNames,
                // so all three logged fields carry the same names.
                var drawingObjectNames = seriesNames;

                var compFactTypes = seriesToLogPrettyized.Select(series => series.CompositeWeightings.ToString()).ToArray();
                var compSeriesNames = drawingObjectNames;
                // The chart currency is kept as text so each series' FetchCurrency can be compared
                // with it.
                var chartCurrency = chart.CurrencyResolver.GetCurrencyInfo().ToString();

                var seriesCurrency = seriesToLogPrettyized.Select(series => series.CurrencyResolver.FetchCurrency).ToArray();
                // Counts series whose currency text differs from the chart's; with a chart
                // currency of A and series in A, A and B, the count is 1.
                var seriesUsingAlternateCurrency = seriesToLogPrettyized.Count(series => series.CurrencyResolver.FetchCurrency.CompareTo(chartCurrency) != 0);
                var alternateBackground = chart.AlternatingBackground.Mode.ToString();

                var seriesStyles = seriesToLogPrettyized.Select(series => series.ActiveDrawStyle.FdsChartDrawStyle.ToString()).ToArray();

                // Each of these four counts the series whose own flag disagrees with the matching
                // capability on its SeriesBehavior; a chart where all agree logs zeros.
                var seriesIncorrectlyComparable = seriesToLogPrettyized.Count(series => series.SeriesBehavior.CanBeCompared != series.IsComparable);
                var seriesIncorrectlyRelable = seriesToLogPrettyized.Count(series => series.SeriesBehavior.CanBeRelative != series.IsRelable);
                var seriesIncorrectlyIndexable = seriesToLogPrettyized.Count(series => series.SeriesBehavior.CanBeIndexed != series.IsIndexable);
                var seriesIncorrectlyHidden = seriesToLogPrettyized.Count(series => series.SeriesBehavior.IsHidden != series.IsHideInRelAndInd);
                

                // Property names of this anonymous object are the logged keys, so renaming one
                // changes the record even where the local variable stays the same.
                return new
                {
                    FileAlreadyOpened = fileAlreadyOpened,
                    NumberOfSecuritiesAndStudies = idCount,
                    AnnotationCount = numAnnotations,
                    ModifiedAnnotationCount = numModifiedAnnotations,
                    Annotations = annotationNames,
                    StaticBenchmarksCount = staticBenchmarksCount,
                    DynamicBenchmarksCount = dynamicBenchmarksCount,
                    PrimaryComparisonsCount = primaryComparisonCount,
                    NonPrimaryComparisonsCount = nonPrimaryComparisonCount,
                    ChartStartDate = chartStartDate,
                    ChartEndDate = chartEndDate,
                    Frequency = chartFrequency,
                    PlotsCount = plotsCount,
                    SeriesCount = seriesCount,
                    CompSeriesCount = compSeriesCount,
                    isGraphAll = graphAll,
                    IsSaved = chartFilePath,
                    ChartType = chartType,
                    Name = chartName,
                    ShowSeriesInItsOwnFrequency = showAllSeriesInOwnFrequency,
                    StatsMode = statsDisplayMode,
                    WhichStats = whichStats,
                    ShowEOLValues = endOfLineLabelsMode,
                    SeriesWithParentNames = seriesWithParentNames,
                    SeriesShowEOLValues = seriesEndOfLineLabelsModes,
                    SeriesStudies = seriesStudies,
                    SeriesPrices = seriesPrices,
                    SeriesParents = seriesParents,
                    SeriesParentModes = seriesParentMode,
                    SeriesParentIndexFixedValuesStartDate = seriesParentIndexFixedValueStartDate,
                    SeriesParentIndexFixedValues = seriesParentIndexFixedValue,
                    SeriesParentIndexModes = seriesParentIndexMode,
                    SeriesParentRelativeMode = seriesParentRelativeMode,
                    SeriesParentRelativeModeValue = seriesParentRelativeModeVal,
                    ActiveIDs = primarySeriesIdentifiers,
                    SeriesNames = seriesNames,
                    IncorrectlyComparable = seriesIncorrectlyComparable,
                    IncorrectlyRelable = seriesIncorrectlyRelable,
                    IncorrectlyIndexable = seriesIncorrectlyIndexable,
                    IncorrectlyHidden = seriesIncorrectlyHidden,
                    DrawingObjects = drawingObjects,
                    DrawingObjectNames = drawingObjectNames,
                    CompositeFactTypes = compFactTypes,
                    Currency = chartCurrency,
                    CompSeriesNames = compSeriesNames,
                    PerSeriesCurrency = seriesCurrency,
                    CurrencyOverrideCount = seriesUsingAlternateCurrency,
                    AlternatingBackgroundType = alternateBackground,
                    FdsChartDrawStyles = seriesStyles
                };
            }
            );
        }

        /// <summary>
        /// Defines benchmark identity: dynamic benchmarks match by DynamicID, others by their
        /// resolved identifier list.
        /// </summary>
        public class BenchmarkIdentifierInfoComparer : IEqualityComparer<BenchmarkIdentifierInfo>
        {
            public bool Equals(BenchmarkIdentifierInfo info1, BenchmarkIdentifierInfo info2)
            {
                // If either side is dynamic, only the DynamicIDs are compared and ResolvedIDs are
                // ignored.
                if (info1.IsDynamic || info2.IsDynamic)
                {
                    return info1.DynamicID == info2.DynamicID;
                }
                // SequenceEqual is order-sensitive, so lists holding the same IDs in a different
                // order are not equal.
                return info1.ResolvedIDs.SequenceEqual(info2.ResolvedIDs);
            }

            public int GetHashCode(BenchmarkIdentifierInfo info)
            {
                if (info.IsDynamic)
                {
                    return info.DynamicID.GetHashCode();
                }
                // XOR makes the hash ignore order, which is allowed since unequal items may share
                // a hash; an empty list hashes to 0, and so does a pair of identical IDs, since
                // they cancel.
                return info.ResolvedIDs.Aggregate(0, (int hash, string id) => hash ^ id.GetHashCode());
            }
        }
    }

#region For The 2016 Calendar Year
    /// <summary>
    /// This class will have the properties: 
    /// Chart underlying type AND Chart current behavior type
    /// </summary>
    [Serializable]
    public class ChartTypeLogItem
    {
        /// <summary>
        /// Excluded from Newtonsoft JSON output, so a serialized item carries the display text in
        /// UnderlyingChartType and the behavior name, not the raw ChartType value.
        /// </summary>
        [JsonIgnore]
        public ChartType ChartType { get; set; }

        /// <summary>
        /// The underlying ICS Chart Type. Make sure name matches the field name in usage logs
        /// </summary>
        public string UnderlyingChartType => this.ChartType.GetDisplayDescription();

        /// <summary>
        /// Name associated with the current ChartBehavior's name. 
        /// Even if the chart behavior is the internal chart behavior, make sure this is set
        /// </summary>
        public string BehaviorChartType { get; set; }
    }
#endregion
}
