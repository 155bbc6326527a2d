/*
 * Keeps, for each supported drawing tool, an ordered table of attribute maps and uses it to
 * convert between typed configuration options and the flat string attributes of a chart, in both
 * directions. The constructor builds the table from GetDefaultToolToOptionCollection and hands the
 * UI service provider to every map. After construction, the per-tool dictionaries are the shared
 * state that every other method reads, and SetDefaultOptions is the only method here that assigns
 * a map's DefaultOption. GetDefaultOptions and GetOptionClassification answer lookups and return
 * empty or unclassified results for unknown input. The two Generate methods push attributes
 * through the maps to build options, or options through the maps to build attributes, and each
 * call adds its own map for attributes that no registered option covers. SetDefaultOptions and
 * both Generate methods throw NotSupportedException for a tool that has no table.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions.Serialization;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Utilities.Atlas;

#endregion Using Directives

namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    /// <summary>
    /// Provides access to configuration options for studio drawing tools.
    /// </summary>
    [Export(typeof(IDrawingToolConfigurationOptionService))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public sealed class DrawingToolConfigurationOptionService : IDrawingToolConfigurationOptionService
    {
        /// <summary>
        /// A BaseLine Series configuration option identifier.
        /// </summary>
        public const string SupportsSeriesLineBaselineOptionsId = "SupportsSeriesLineBaselineOptions";

        #region Fields

        /// <summary>
        /// Defines a collection of dictionaries from drawing tools to configuration descriptors.
        /// </summary>
        private readonly Dictionary<DrawingTools, OrderedDictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap>> _toolToOptions;

        #endregion Fields

        #region Construction

        /// <summary>
        /// Builds the built-in option catalogue: for each drawing tool, the list of attribute maps
        /// the service will manage, in the order they should be numbered. Every call constructs new
        /// map, option and descriptor objects with new, so the instance built in the constructor
        /// owns its own maps. Those maps are later given a service provider and may have their
        /// DefaultOption replaced, and nothing else holds them. The static field and constant
        /// references inside the entries are shared as usual. The returned lists are read only
        /// once, by the constructor, and are not kept.
        /// </summary>
        private static Dictionary<DrawingTools, IEnumerable<ConfigurationOptionAttributeMap>> GetDefaultToolToOptionCollection()
        {
            // The initializer uses indexer syntax, so a tool key written twice would silently
            // replace the earlier list rather than throw. There are twenty tool keys, from
            // MovingAvg through TextBox. Inside each entry, the descriptor is built with the same
            // tool as its dictionary key. That matters because GetOptionClassification finds the
            // tool's dictionary through descriptor.ToolType, so a descriptor naming another tool
            // could not be found there. Every classification is created with ordinal 0, and
            // GetOptionClassification replaces that ordinal with the entry's position in its list.
            // The position therefore depends only on the order written here.
            var result = new Dictionary<DrawingTools, IEnumerable<ConfigurationOptionAttributeMap>>
            {
                [DrawingTools.MovingAvg] = new List<ConfigurationOptionAttributeMap>
                    {
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    DrawingToolConfigConstants.SupportsShowFormula,
                                    DrawingTools.MovingAvg,
                                    ConfigurationOptionType.ToggleOption),
                                true),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Show Value",
                                0),
                            new EnableDisableMasterSlaveAttributeNameValueCollection(
                                new EnableDisableAttributeNameValue(
                                    "RegressionLabel0Level",
                                    FdsChartConstants.True,
                                    FdsChartConstants.False),
                                new List<EnableDisableAttributeNameValue>
                                    {
                                        new EnableDisableAttributeNameValue(
                                            "SeriesLabel1HPosition",
                                            "1",
                                            "0"),
                                        new EnableDisableAttributeNameValue(
                                            "SeriesQuickLabelText",
                                            string.Empty,
                                            string.Empty),
                                        new EnableDisableAttributeNameValue(
                                            "SeriesQuickLabel",
                                            FdsChartConstants.False,
                                            FdsChartConstants.False)
                                    })),
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    DrawingToolConfigConstants.SupportsHarmonicAverage,
                                    DrawingTools.MovingAvg,
                                    ConfigurationOptionType.ToggleOption),
                                false),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Harmonic Average",
                                0),
                            new EnableDisableMasterSlaveAttributeNameValueCollection(
                                new EnableDisableAttributeNameValue(
                                    "RegressionZeroOrderIsHarmonicMean",
                                    FdsChartConstants.True,
                                    FdsChartConstants.False),
                                new List<EnableDisableAttributeNameValue>
                                    {
                                        new EnableDisableAttributeNameValue(
                                            "SeriesLabel1Text",
                                            AverageSeries.HarmonicAverageLabelsFormula,
                                            AverageSeries.StandardDeviationLabelsFormula),
                                        new EnableDisableAttributeNameValue(
                                            "RegressionStdDevFromTrend",
                                            FdsChartConstants.True,
                                            FdsChartConstants.True)
                                    })),
                        new OptionalSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<OptionalSeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.MovingAvg,
                                    ConfigurationOptionType.OptionalSeriesLineOptions),
                                    new OptionalSeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1,
                                    true)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Average Line",
                                0),
                            new MasterSlaveAttributeNameCollection(FdsChartConstants.SeriesColor, Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>())),
                        new StandardDeviationBandsLineOptionsInfoAttributeMap(
                            new ConfigurationOption<StandardDeviationBandsLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsStdDevSeriesLineOptions",
                                    DrawingTools.MovingAvg,
                                    ConfigurationOptionType.StandardDeviationBandsLineOptions),
                                    new StandardDeviationBandsLineOptionsInfo(
                                    new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false),
                                        new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false),
                                        new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false))),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Standard Deviation",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Style",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Style",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Style",
                                Enumerable.Empty<string>())),
                    },
                [DrawingTools.PolynomialRegression] = new List<ConfigurationOptionAttributeMap>
                    {
                        new ToggleDecimalPrecisionAttributeMap(
                            new ConfigurationOption<ToggleDecimalPrecision>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsShowFormulaPrecision",
                                    DrawingTools.PolynomialRegression,
                                    ConfigurationOptionType.ToggleDecimalPrecision),
                                new ToggleDecimalPrecision(
                                    new AutomaticDecimalPrecision(2),
                                    false)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Show Formula",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesQuickLabel",
                                SingletonEnumerable.Create(string.Empty)),
                            new MasterSlaveAttributeNameCollection("RegressionFormulaFormat", SingletonEnumerable.Create(string.Empty))),
                        new OptionalSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<OptionalSeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.PolynomialRegression,
                                    ConfigurationOptionType.OptionalSeriesLineOptions),
                                new OptionalSeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1,
                                    true)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Regression Line",
                                0),
                            new MasterSlaveAttributeNameCollection(FdsChartConstants.SeriesColor, Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>())),
                        new StandardDeviationBandsLineOptionsInfoAttributeMap(
                            new ConfigurationOption<StandardDeviationBandsLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsStdDevSeriesLineOptions",
                                    DrawingTools.PolynomialRegression,
                                    ConfigurationOptionType.StandardDeviationBandsLineOptions),
                                    new StandardDeviationBandsLineOptionsInfo(
                                    new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false),
                                        new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false),
                                        new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false))),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Standard Deviation",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Style",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Style",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Style",
                                Enumerable.Empty<string>())),
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsDeviationMethodology",
                                    DrawingTools.PolynomialRegression,
                                    ConfigurationOptionType.ToggleDeviationMethodology),
                                true), 
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Deviation Methodology",
                                0), 
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevFromTrend", 
                                SingletonEnumerable.Create(string.Empty)))
                    },
                [DrawingTools.Median] = new List<ConfigurationOptionAttributeMap>
                    {
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsShowFormula",
                                    DrawingTools.Median,
                                    ConfigurationOptionType.ToggleOption),
                                true), 
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Show Value",
                                0),
                            new EnableDisableMasterSlaveAttributeNameValueCollection(
                                new EnableDisableAttributeNameValue(
                                    "RegressionLabel0Level",
                                    FdsChartConstants.True,
                                    FdsChartConstants.False),
                                new List<EnableDisableAttributeNameValue>
                                    {
                                        new EnableDisableAttributeNameValue(
                                            "SeriesLabel1HPosition",
                                            "1",
                                            "0"),
                                        new EnableDisableAttributeNameValue(
                                            "SeriesLabel1Text",
                                            MedianSeries.StandardDeviationLabelsFormula,
                                            string.Empty),
                                        new EnableDisableAttributeNameValue(
                                            "SeriesQuickLabelText",
                                            string.Empty,
                                            string.Empty), new EnableDisableAttributeNameValue(
                                            "SeriesQuickLabel",
                                            FdsChartConstants.False,
                                            FdsChartConstants.False)
                                    })),
                        new OptionalSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<OptionalSeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.Median,
                                    ConfigurationOptionType.OptionalSeriesLineOptions),
                                    new OptionalSeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1,
                                    true)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Median Line",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.SeriesColor,
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>())),
                        new StandardDeviationBandsLineOptionsInfoAttributeMap(
                            new ConfigurationOption<StandardDeviationBandsLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsStdDevSeriesLineOptions",
                                    DrawingTools.Median,
                                    ConfigurationOptionType.StandardDeviationBandsLineOptions),
                                    new StandardDeviationBandsLineOptionsInfo(
                                    new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false),
                                        new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false),
                                        new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false))),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Standard Deviation",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Style",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Style",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Style",
                                Enumerable.Empty<string>()))
                    },
                [DrawingTools.Average] = new List<ConfigurationOptionAttributeMap>
                    {
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    DrawingToolConfigConstants.SupportsShowFormula,
                                    DrawingTools.Average,
                                    ConfigurationOptionType.ToggleOption),
                                false),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Show Value",
                                0),
                            new EnableDisableMasterSlaveAttributeNameValueCollection(
                                new EnableDisableAttributeNameValue(
                                    "RegressionLabel0Level",
                                    FdsChartConstants.True,
                                    FdsChartConstants.False),
                                new List<EnableDisableAttributeNameValue>
                                    {
                                        new EnableDisableAttributeNameValue(
                                            "SeriesLabel1HPosition",
                                            "1",
                                            "0")
                                    })),
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    DrawingToolConfigConstants.SupportsHarmonicAverage,
                                    DrawingTools.Average,
                                    ConfigurationOptionType.ToggleOption),
                                false), 
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Harmonic Average",
                                0),
                            new EnableDisableMasterSlaveAttributeNameValueCollection(
                                new EnableDisableAttributeNameValue(
                                    "RegressionZeroOrderIsHarmonicMean",
                                    FdsChartConstants.True,
                                    FdsChartConstants.False),
                                new List<EnableDisableAttributeNameValue>
                                    {
                                        new EnableDisableAttributeNameValue(
                                            "SeriesLabel1Text",
                                            AverageSeries.HarmonicAverageLabelsFormula,
                                            AverageSeries.StandardDeviationLabelsFormula),
                                        new EnableDisableAttributeNameValue(
                                            "RegressionStdDevFromTrend",
                                            FdsChartConstants.True,
                                            FdsChartConstants.False)
                                    })),
                        new OptionalSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<OptionalSeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.Average,
                                    ConfigurationOptionType.OptionalSeriesLineOptions),
                                    new OptionalSeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1,
                                    true)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Average Line",
                                0),
                            new MasterSlaveAttributeNameCollection(FdsChartConstants.SeriesColor, Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>())),
                        new StandardDeviationBandsLineOptionsInfoAttributeMap(
                            new ConfigurationOption<StandardDeviationBandsLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsStdDevSeriesLineOptions",
                                    DrawingTools.Average,
                                    ConfigurationOptionType.StandardDeviationBandsLineOptions),
                                    new StandardDeviationBandsLineOptionsInfo(
                                    new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        true),
                                        new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false),
                                        new OptionalSeriesLineOptionsInfo(
                                        SeriesColorInfo.CreateSeriesNumber(0),
                                        1,
                                        1,
                                        false))),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Standard Deviation",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG1Style",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG2Style",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Color",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Width",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "RegressionStdDevBandFG3Style",
                                Enumerable.Empty<string>()))
                    },
                [DrawingTools.FibonacciArc] = new List<ConfigurationOptionAttributeMap>
                    {
                        new FibonacciLabelsAttributeMap(
                            new ConfigurationOption<FibonacciLabels>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsFibonacciLabel",
                                    DrawingTools.FibonacciArc,
                                    ConfigurationOptionType.FibonacciLabels),
                                FibonacciLabels.ShowBoth),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Labels",
                                0)),
                        new ExtendLineDirectionAttributeMap(
                            new ConfigurationOptionDescriptor(
                                "ExtendLineDirection",
                                DrawingTools.FibonacciArc,
                                ConfigurationOptionType.ExtendLineDirection),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                string.Empty, 0),
                            ExtendLineDirection.Right),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.FibonacciArc,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    3)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Series",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGColor",
                                new List<string> { "SeriesLabel1FontColor", "SeriesLabel2FontColor" }),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()), true),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SupportsSeriesLineBaselineOptionsId,
                                    DrawingTools.FibonacciArc,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    3)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Baseline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.BaseLineFgColor,
                                SingletonEnumerable.Create("InteractionHandleFGColor")),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGStyle",
                                Enumerable.Empty<string>()), false),
                        new FibonacciLevelsAttributeMap(
                            new ConfigurationOption<FibonacciLevels>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsFibonacciLevels",
                                    DrawingTools.FibonacciArc,
                                    ConfigurationOptionType.FibonacciLevels),
                                    new FibonacciLevels(FibonacciLevels.DefaultFibonacciLevelsPerTool[DrawingTools.FibonacciArc])),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Levels",
                                0))
                    },
                [DrawingTools.FibonacciTime] = new List<ConfigurationOptionAttributeMap>
                    {
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsToggleFibonacciLabel",
                                    DrawingTools.FibonacciTime,
                                    ConfigurationOptionType.ToggleOption),
                                true), 
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Show Percent",
                                0),
                            new EnableDisableMasterSlaveAttributeNameValueCollection(
                                new EnableDisableAttributeNameValue(
                                    "SeriesLabelsMask",
                                    "1",
                                    "0"),
                                Enumerable.Empty<EnableDisableAttributeNameValue>())),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.FibonacciTime,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Series",
                                0), 
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGColor",
                                new List<string> { "SeriesLabel1FontColor" }),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle", 
                                Enumerable.Empty<string>()), true),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SupportsSeriesLineBaselineOptionsId,
                                    DrawingTools.FibonacciTime,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Baseline", 
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.BaseLineFgColor,
                                SingletonEnumerable.Create("InteractionHandleFGColor")),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGStyle",
                                Enumerable.Empty<string>()), false),
                        new FibonacciLevelsAttributeMap(
                            new ConfigurationOption<FibonacciLevels>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsFibonacciLevels",
                                    DrawingTools.FibonacciTime,
                                    ConfigurationOptionType.FibonacciLevels),
                                    new FibonacciLevels(FibonacciLevels.DefaultFibonacciLevelsPerTool[DrawingTools.FibonacciTime])),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting", 
                                "Levels",
                                0))
                    },
                [DrawingTools.FibonacciRetracements] = new List<ConfigurationOptionAttributeMap>
                    {
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsToggleFibonacciLabel",
                                    DrawingTools.FibonacciRetracements,
                                    ConfigurationOptionType.ToggleOption),
                                true),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Show Value",
                                0),
                            new EnableDisableMasterSlaveAttributeNameValueCollection(
                                new EnableDisableAttributeNameValue(
                                    "SeriesLabelsMask",
                                    "1",
                                    "0"),
                                Enumerable.Empty<EnableDisableAttributeNameValue>())),
                        new ExtendLineDirectionAttributeMap(
                            new ConfigurationOptionDescriptor(
                                "ExtendLineDirection",
                                DrawingTools.FibonacciRetracements,
                                ConfigurationOptionType.ExtendLineDirection),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                string.Empty,
                                0),
                            ExtendLineDirection.Both),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.FibonacciRetracements,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Series",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGColor",
                                new List<string> { "SeriesLabel1FontColor", "SeriesLabel2FontColor" }),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()), true),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SupportsSeriesLineBaselineOptionsId,
                                    DrawingTools.FibonacciRetracements,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Baseline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.BaseLineFgColor,
                                SingletonEnumerable.Create("InteractionHandleFGColor")),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGStyle",
                                Enumerable.Empty<string>()), false)
                    },
                [DrawingTools.FibonacciFan] = new List<ConfigurationOptionAttributeMap>
                    {
                        new FibonacciLabelsAttributeMap(
                            new ConfigurationOption<FibonacciLabels>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsFibonacciLabel",
                                    DrawingTools.FibonacciFan,
                                    ConfigurationOptionType.FibonacciLabels),
                                FibonacciLabels.ShowPercent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Labels",
                                0)),
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    "ExtendLineDirection",
                                    DrawingTools.FibonacciFan,
                                    ConfigurationOptionType.ToggleOption),
                                true),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Extend Line",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "ExtendLine",
                                Enumerable.Empty<string>())),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.FibonacciFan,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Series",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGColor",
                                new List<string> { "SeriesLabel1FontColor", "SeriesLabel2FontColor" }),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()), true),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SupportsSeriesLineBaselineOptionsId,
                                    DrawingTools.FibonacciFan,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Baseline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.BaseLineFgColor,
                                SingletonEnumerable.Create("InteractionHandleFGColor")),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGStyle",
                                Enumerable.Empty<string>()), false),
                        new FibonacciLevelsAttributeMap(
                            new ConfigurationOption<FibonacciLevels>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsFibonacciLevels",
                                    DrawingTools.FibonacciFan,
                                    ConfigurationOptionType.FibonacciLevels),
                                    new FibonacciLevels(FibonacciLevels.DefaultFibonacciLevelsPerTool[DrawingTools.FibonacciFan])),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Levels",
                                0))
                    },
                [DrawingTools.FibonacciFrame] = new List<ConfigurationOptionAttributeMap>
                    {
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.FibonacciFrame,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Attributes",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGColor",
                                new List<string> { "InteractionHandleFGColor" }),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()), true)
                    },
                [DrawingTools.FibonacciLine] = new List<ConfigurationOptionAttributeMap>
                    {
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SeriesLineOptions",
                                    DrawingTools.FibonacciLine,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Attributes",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.SeriesColor,
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()), true),
                        new ToggleOptionAttributeMap(
                            new ConfigurationOption<bool>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsShowFormula",
                                    DrawingTools.FibonacciLine,
                                    ConfigurationOptionType.ToggleOption),
                                true),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Show Value",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesQuickLabel",
                                SingletonEnumerable.Create(string.Empty))),
                        new DataPointComponentAttributeMap(
                            "DUMMY",
                            new ConfigurationOptionDescriptor(
                                "SinglePointValueId",
                                DrawingTools.FibonacciLine,
                                ConfigurationOptionType.DataPointComponent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "Value",
                                0),
                            DataPointComponentFactory.CreateDataPointComponent(
                                NA.NAFromT<float>(),
                                DataType.Float))
                    },
                [DrawingTools.FibonacciDagger] = new List<ConfigurationOptionAttributeMap>
                    {
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SeriesLineOptions",
                                    DrawingTools.FibonacciDagger,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Attributes",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.SeriesColor,
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()), true),
                        new DataPointComponentAttributeMap(
                            "DUMMY",
                            new ConfigurationOptionDescriptor(
                                "SinglePointDateTimeId",
                                DrawingTools.FibonacciDagger,
                                ConfigurationOptionType.DataPointComponent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "Date",
                                0),
                            DataPointComponentFactory.CreateDataPointComponent(
                                NA.NAFromT<DateTime>(),
                                DataType.DateTime))
                    },
                [DrawingTools.FibonacciClusterBandHorizontal] = new List<ConfigurationOptionAttributeMap>
                    {
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.FibonacciClusterBandHorizontal,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Series",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGColor",
                                new List<string> { "SeriesLabel1FontColor" }),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()),
                            true),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesBaselineOptions",
                                    DrawingTools.FibonacciClusterBandHorizontal,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Baseline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.BaseLineFgColor,
                                SingletonEnumerable.Create("InteractionHandleFGColor")),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGWidth",
                                new List<string> { "InteractionHandleFGWidth" }),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGStyle",
                                Enumerable.Empty<string>()), false),
                        new DataPointComponentAttributeMap(
                            "StartDatapoint",
                            new ConfigurationOptionDescriptor(
                                "FirstPoint",
                                DrawingTools.FibonacciClusterBandHorizontal,
                                ConfigurationOptionType.DataPointComponent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "Start Point",
                                0),
                            DataPointComponentFactory.CreateDataPointComponent(
                                NA.NAFromT<DateTime>(),
                                DataType.DateTime)),
                        new DataPointComponentAttributeMap(
                            "EndDatapoint",
                            new ConfigurationOptionDescriptor(
                                "LastPoint",
                                DrawingTools.FibonacciClusterBandHorizontal,
                                ConfigurationOptionType.DataPointComponent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "End Point",
                                0),
                            DataPointComponentFactory.CreateDataPointComponent(
                                NA.NAFromT<DateTime>(),
                                DataType.DateTime))
                    },
                [DrawingTools.FibonacciClusterBandVertical] = new List<ConfigurationOptionAttributeMap>
                    {
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.FibonacciClusterBandVertical,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Series",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.SeriesFgColor,
                                new List<string> { "SeriesLabel1FontColor" }),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()), true),
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesBaselineOptions",
                                    DrawingTools.FibonacciClusterBandVertical,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    1)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Baseline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.BaseLineFgColor,
                                SingletonEnumerable.Create("InteractionHandleFGColor")),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGWidth",
                                new List<string> { "InteractionHandleFGWidth" }),
                            new MasterSlaveAttributeNameCollection(
                                "BaseLineFGStyle",
                                Enumerable.Empty<string>()), false),
                        new DataPointComponentAttributeMap(
                            "StartDatapoint",
                            new ConfigurationOptionDescriptor(
                                "FirstPoint",
                                DrawingTools.FibonacciClusterBandVertical,
                                ConfigurationOptionType.DataPointComponent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "Start Point",
                                0),
                            DataPointComponentFactory.CreateDataPointComponent(
                                NA.NAFromT<DateTime>(),
                                DataType.DateTime)),
                        new DataPointComponentAttributeMap(
                            "EndDatapoint",
                            new ConfigurationOptionDescriptor(
                                "LastPoint",
                                DrawingTools.FibonacciClusterBandVertical,
                                ConfigurationOptionType.DataPointComponent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "End Point",
                                0),
                            DataPointComponentFactory.CreateDataPointComponent(
                                NA.NAFromT<DateTime>(),
                                DataType.DateTime))
                    },
                [DrawingTools.Trendlines] = new List<ConfigurationOptionAttributeMap>
                    {
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SeriesLineOptions",
                                    DrawingTools.Trendlines,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Trendline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.SeriesColor,
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()),
                            true),
                        new ExtendLineDirectionAttributeMap(
                            new ConfigurationOptionDescriptor(
                                "ExtendLineDirection",
                                DrawingTools.Trendlines,
                                ConfigurationOptionType.ExtendLineDirection),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                string.Empty,
                                0),
                            ExtendLineDirection.None),
                        new DataPointWithDataTypesAttributeMap(
                            new ConfigurationOptionDescriptor(
                                "FirstPoint",
                                DrawingTools.Trendlines,
                                ConfigurationOptionType.DataPointComponentWithDataTypes),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "Start Point", 0),
                            new DataPointWithDataTypes(
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<DateTime>(),
                                    DataType.DateTime),
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<double>(),
                                    DataType.Float))),
                        new DataPointWithDataTypesAttributeMap(
                            new ConfigurationOptionDescriptor(
                                "SecondPoint",
                                DrawingTools.Trendlines,
                                ConfigurationOptionType.DataPointComponentWithDataTypes),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "End Point",
                                0),
                            new DataPointWithDataTypes(
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<DateTime>(),
                                    DataType.DateTime),
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<double>(),
                                    DataType.Float)))
                    },
                [DrawingTools.Volatility] = new List<ConfigurationOptionAttributeMap>
                    {
                        new ChangeOverRangeDecimalPrecisionAttributeMap(
                            new ConfigurationOption<DecimalPrecision>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsDecimalPrecision",
                                    DrawingTools.Volatility,
                                    ConfigurationOptionType.DecimalPrecision),
                                new AutomaticDecimalPrecision(2)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Decimal Precision", 0)),
                        new ChangeOverRangeSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<ChangeOverRangeSeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsChangeOverRangeLineOptions",
                                    DrawingTools.Volatility,
                                    ConfigurationOptionType.ChangeOverRangeSeriesLineOptions),
                                new ChangeOverRangeSeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(
                                        15),
                                    SeriesColorInfo.CreateSeriesNumber(
                                        14),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Baseline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "PositiveColor",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "NegativeColor",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection("SeriesFGStyle", Enumerable.Empty<string>())),
                        new DataPointWithDataTypesAttributeMap(
                            new ConfigurationOptionDescriptor(
                                "FirstPoint",
                                DrawingTools.Volatility,
                                ConfigurationOptionType.DataPointComponentWithDataTypes),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "Start Point", 0),
                            new DataPointWithDataTypes(
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<DateTime>(),
                                    DataType.DateTime),
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<double>(),
                                    DataType.Float))),
                        new DataPointWithDataTypesAttributeMap(
                            new ConfigurationOptionDescriptor(
                                "SecondPoint",
                                DrawingTools.Volatility,
                                ConfigurationOptionType.DataPointComponentWithDataTypes),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "End Point",
                                0),
                            new DataPointWithDataTypes(
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<DateTime>(),
                                    DataType.DateTime),
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<double>(),
                                    DataType.Float)))
                    },
                [DrawingTools.Rectangle] = new List<ConfigurationOptionAttributeMap>
                    {
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.Rectangle,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Outline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.SeriesOutlineColor,
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()),
                            true),
                        new SeriesFillColorTransparencyOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesFillColorTransparencyOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesFillTransparency",
                                    DrawingTools.Rectangle,
                                    ConfigurationOptionType.SeriesFillColorTransparencyOptions),
                                    new SeriesFillColorTransparencyOptionsInfo(
                                    SeriesFillColorInfo.CreateFromDisabled(),
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Fill",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesColor",
                                Enumerable.Empty<string>()),
                            new EnableDisableAttributeNameValue(
                                "SeriesBGStyle",
                                "0",
                                "1"),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesBGAlpha",
                                Enumerable.Empty<string>()))
                    },
                [DrawingTools.RectangleText] = new List<ConfigurationOptionAttributeMap>
                    {
                        new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.RectangleText,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Outline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.SeriesOutlineColor,
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()),
                            true),
                        new SeriesFillColorTransparencyOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesFillColorTransparencyOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesFillTransparency",
                                    DrawingTools.RectangleText,
                                    ConfigurationOptionType.SeriesFillColorTransparencyOptions),
                                    new SeriesFillColorTransparencyOptionsInfo(
                                    SeriesFillColorInfo.CreateFromDisabled(),
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Fill",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesColor",
                                Enumerable.Empty<string>()),
                            new EnableDisableAttributeNameValue(
                                "SeriesBGStyle",
                                "0",
                                "1"),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesBGAlpha",
                                Enumerable.Empty<string>()))
                    },
                [DrawingTools.Region] = new List<ConfigurationOptionAttributeMap>
                {
                    new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    SeriesDrawingSeries.PrimaryColorOptionId,
                                    DrawingTools.Region,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Outline",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                FdsChartConstants.SeriesOutlineColor,
                                SingletonEnumerable.Create(FdsChartConstants.SeriesOutlineColor)),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesFGStyle",
                                Enumerable.Empty<string>()),
                            true),
                    new SeriesFillColorTransparencyOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesFillColorTransparencyOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesFillTransparency",
                                    DrawingTools.Region,
                                    ConfigurationOptionType.SeriesFillColorTransparencyOptions),
                                    new SeriesFillColorTransparencyOptionsInfo(
                                    SeriesFillColorInfo.CreateFromColor(System.Windows.Media.Color.FromRgb(0, 174, 239)),
                                    100)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Fill",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesColor",
                                Enumerable.Empty<string>()),
                            new EnableDisableAttributeNameValue(
                                "SeriesBGStyle",
                                "0",
                                "1"),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesBGAlpha",
                                Enumerable.Empty<string>()))
                },
                [DrawingTools.LineBreak] = new List<ConfigurationOptionAttributeMap>
                {
                    new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesBorderOptions",
                                    DrawingTools.LineBreak,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Border",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFGColor",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFGStyle",
                                Enumerable.Empty<string>()),
                            true),
                    new SeriesFillColorInfoAttributeMap(
                            new ConfigurationOption<SeriesFillColorInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesFillColor",
                                    DrawingTools.LineBreak,
                                    ConfigurationOptionType.SeriesFillColor),
                                    SeriesFillColorInfo.CreateFromDisabled()),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Fill",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueBGColor",
                                Enumerable.Empty<string>()),
                            new EnableDisableAttributeNameValue(
                                "SeriesValueBGStyle", 
                                "0", 
                                "1")),
                    new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesArrowOptions",
                                    DrawingTools.LineBreak,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Arrow",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueArrowFGColor",
                                new List<string> { "SeriesValueArrowBGColor" }),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueArrowFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueArrowFGStyle",
                                Enumerable.Empty<string>()),
                            true),
                    new SeriesFontOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesFontOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsFontOptions",
                                    DrawingTools.LineBreak,
                                    ConfigurationOptionType.SeriesFontOptions),
                                new SeriesFontOptionsInfo(
                                    new System.Windows.Media.FontFamily("Arial"),
                                    12d,
                                    FontColor.CreateAutomaticColor(),
                                    FCPosition.FC_POSITION_CENTER)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Text",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFontFamily",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFontColor",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFontHeight",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFontAlignment",
                                Enumerable.Empty<string>())),
                    new DataPointComponentAttributeMap(
                            "DUMMY",
                            new ConfigurationOptionDescriptor(
                                "TextContent",
                                DrawingTools.LineBreak,
                                ConfigurationOptionType.DataPointComponent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "Edit Text", 0),
                            DataPointComponentFactory.CreateDataPointComponent(
                                NA.NAFromT<string>(),
                                DataType.String)),
                },
                [DrawingTools.TextBox] = new List<ConfigurationOptionAttributeMap>
                {
                    new RequiredSeriesLineOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesLineOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesBorderOptions",
                                    DrawingTools.TextBox,
                                    ConfigurationOptionType.RequiredSeriesLineOptions),
                                new SeriesLineOptionsInfo(
                                    SeriesColorInfo.CreateSeriesNumber(0),
                                    1,
                                    0)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Border",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFGColor",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFGWidth",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFGStyle",
                                Enumerable.Empty<string>()),
                            true),
                    new SeriesFillColorInfoAttributeMap(
                            new ConfigurationOption<SeriesFillColorInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsSeriesFillColor",
                                    DrawingTools.TextBox,
                                    ConfigurationOptionType.SeriesFillColor),
                                    SeriesFillColorInfo.CreateFromDisabled()),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Fill",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueBGColor",
                                Enumerable.Empty<string>()),
                            new EnableDisableAttributeNameValue(
                                "SeriesValueBGStyle",
                                "0",
                                "1")),
                    new SeriesFontOptionsInfoAttributeMap(
                            new ConfigurationOption<SeriesFontOptionsInfo>(
                                new ConfigurationOptionDescriptor(
                                    "SupportsFontOptions",
                                    DrawingTools.TextBox,
                                    ConfigurationOptionType.SeriesFontOptions),
                                new SeriesFontOptionsInfo(
                                    new System.Windows.Media.FontFamily("Arial"),
                                    12d,
                                    FontColor.CreateAutomaticColor(),
                                    FCPosition.FC_POSITION_CENTER)),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolType | ConfigurationOptionAffinities.ToolInstance,
                                "Formatting",
                                "Text",
                                0),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFontFamily",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFontColor",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFontHeight",
                                Enumerable.Empty<string>()),
                            new MasterSlaveAttributeNameCollection(
                                "SeriesValueFontAlignment",
                                Enumerable.Empty<string>())),
                    new DataPointComponentAttributeMap(
                            "DUMMY",
                            new ConfigurationOptionDescriptor(
                                "TextContent",
                                DrawingTools.TextBox,
                                ConfigurationOptionType.DataPointComponent),
                            new ConfigurationOptionClassificationDescriptor(
                                ConfigurationOptionAffinities.ToolInstance,
                                "Data",
                                "Edit Text",
                                0),
                            DataPointComponentFactory.CreateDataPointComponent(
                                NA.NAFromT<string>(),
                                DataType.String)),
                }
            };
            // The caller receives a Dictionary, whose enumeration order across tools is not
            // something to depend on. That is harmless here, because each tool is registered into
            // its own ordered dictionary. What does matter is the order of items inside each
            // tool's list, since it becomes the registration order and the reported ordinal.
            // Reordering an entry inside a list changes the ordinal GetOptionClassification
            // returns for it. Reordering whole tool entries has no effect on any result.
            return result;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DrawingToolConfigurationOptionService"/> class.
        /// </summary>
        /// <param name="serviceProvider">
        /// An <see cref="IServiceProvider"/> instance. Must not be <see langword="null"/>.
        /// </param>
        [ImportingConstructor]
        public DrawingToolConfigurationOptionService([UIServices] IServiceProvider serviceProvider)
        {
            // This is a Code Contracts precondition. Whether it is checked at run time depends on
            // the build using the contracts rewriter, because without CONTRACTS_FULL the call is
            // compiled away. In that case a null provider is not rejected here. It flows on to
            // RegisterOptionDefinition and then into every map's SetServiceProvider call, and what
            // those maps do with null is decided outside this class.
            Contract.Requires(serviceProvider != null);

            // The dictionary is created before the loop because RegisterOptionDefinition both
            // reads it and adds to it. The field is readonly, so this is its only assignment. The
            // per-tool ordered dictionaries inside it stay mutable, and SetDefaultOptions later
            // changes the maps they hold. The outer dictionary gains keys only during
            // construction, so the set of supported tools is fixed once the constructor returns.
            _toolToOptions = new Dictionary<DrawingTools, OrderedDictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap>>();

            // The catalogue is built once and walked once, giving each of its tool keys one
            // registration call. Because the keys in a Dictionary are unique, no tool is
            // registered twice from here. The merge behaviour of RegisterOptionDefinition
            // therefore never comes into play during construction, and each tool dictionary starts
            // empty and ends up holding exactly that tool's list.
            foreach (var pair in GetDefaultToolToOptionCollection())
            {
                // The key identifies which per-tool ordered dictionary the maps land in, and it
                // also becomes the tool type that later lookups use to find them.
                var toolType = pair.Key;
                // These are the maps in catalogue order. Their enumeration order becomes the
                // insertion order of the tool's ordered dictionary, and from that comes the
                // ordinal each option reports.
                var attributeConfigurationOptionMaps = pair.Value;
                // The same provider goes to every map of every tool. Each map receives it before
                // it is stored, so no map reachable through the service is left without one after
                // construction.
                RegisterOptionDefinition(toolType, attributeConfigurationOptionMaps, serviceProvider);
            }
        }

        #endregion Construction

        #region IDrawingToolConfigurationOptionService Members

        /// <summary>
        /// Initializes the default options for any configuration options that have a default value.
        /// </summary>
        /// <param name="state">The state to look for default options in.</param>
        /// <param name="staticResMan">The static resource manager for the state.</param>
        public void InitializeDefaultOptionsFromApplicationState(State state, IStaticResourceManager staticResMan)
        {
            // The state is needed to build the ControllerStateWrapper below. Like the other Code
            // Contracts preconditions, this is only enforced when the contracts rewriter is part
            // of the build.
            Contract.Requires(state != null);
            // The static resource manager is the second input the wrapper needs. This method does
            // not use it for anything else.
            Contract.Requires(staticResMan != null);
            // The wrapper is built only to reach the serialized default-options text stored in the
            // application state. It is a local, so it is dropped once this method returns, and the
            // service keeps no reference to the state or the resource manager.
            var controllerState = new ControllerStateWrapper(state, staticResMan);
            // The serialized text may be null or blank when the state has no saved defaults. In
            // that case the defaults that the catalogue put into each map's option stay in effect.
            var defaultValueSerialized = controllerState.DrawingToolDefaultConfigurationOptions;
            // string.IsNullOrWhiteSpace already returns true for null, so together the two tests
            // let through only text that contains at least one non-whitespace character. For
            // example, an empty string or a string of three spaces skips deserialization entirely
            // and leaves every tool's built-in defaults untouched.
            if (defaultValueSerialized != null && !string.IsNullOrWhiteSpace(defaultValueSerialized))
            {
                // Parsing and applying the defaults both happen in the helper, which receives this
                // service so it can apply the results back onto it. No try or catch surrounds the
                // call, so any exception the helper raises for malformed text reaches the caller
                // of InitializeDefaultOptionsFromApplicationState.
                ConfigurationOptionSerializationHelper
                    .DeserializeConfigurationOptionsAndSetAsDefault(this, defaultValueSerialized);
            }
        }

        /// <summary>
        /// Merges a tool's maps into that tool's ordered dictionary, creating the dictionary when
        /// the tool has none yet. Within this class it is private and called only from the
        /// constructor, once per tool in the catalogue. The maps are keyed by their descriptor. A
        /// later map whose descriptor compares equal to an earlier one replaces it instead of
        /// causing an error.
        /// </summary>
        private void RegisterOptionDefinition(DrawingTools toolType, IEnumerable<ConfigurationOptionAttributeMap> optionDefinitions, IServiceProvider serviceProvider)
        {
            // The definitions are enumerated directly below, so they must not be null. As with the
            // other Code Contracts preconditions, the check only runs when the rewriter is used;
            // otherwise a null sequence fails with a NullReferenceException at the foreach.
            Contract.Requires(optionDefinitions != null);
            // The provider is passed unchanged to every map's SetServiceProvider.
            Contract.Requires(serviceProvider != null);

            // The factory lambda creates an empty ordered dictionary only when the tool is not yet
            // present. The returned dictionary is then used as the tool's entry, so calling this
            // twice for the same tool would add to one dictionary rather than replace it.
            var optionDictionary
                = _toolToOptions.GetOrAdd(toolType, key => new OrderedDictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap>());
            // Maps are inserted in the order the sequence yields them. That insertion order is
            // what IndexOfKey reports later, so the first map for a tool comes first and each
            // later one follows in turn.
            foreach (var optionMap in optionDefinitions)
            {
                // The service provider is attached before the map is stored. That way no map in
                // the dictionary is reachable without one.
                optionMap.SetServiceProvider(serviceProvider);
                // The indexer is used rather than Add. If a descriptor equal to one already stored
                // arrives, the new map replaces the stored one instead of throwing.
                optionDictionary[optionMap.Descriptor] = optionMap;
            }
        }

        /// <summary>
        /// Returns the default option value of every map for the tool whose classification includes
        /// the ToolType affinity, in registration order. A tool with no table yields an empty
        /// sequence instead of an exception, unlike SetDefaultOptions and the Generate methods.
        /// </summary>
        public IEnumerable<ConfigurationOption> GetDefaultOptions(DrawingTools toolType)
        {
            // Both branches produce a non-null sequence, either a LINQ query or Enumerable.Empty,
            // so this postcondition holds even for an unknown tool.
            Contract.Ensures(Contract.Result<IEnumerable<ConfigurationOption>>() != null);
            // TryGetValue fills this variable when the tool is registered, and the conditional
            // expression below reads it only in that case.
            OrderedDictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap> defaultOptions;
            // Where keeps an entry only if every bit of ToolType is set in its affinities. For
            // FibonacciLine, the two Formatting entries carry ToolType | ToolInstance and pass.
            // The Data entry carries only ToolInstance, which passes only if that flag itself
            // contains ToolType's bit. Under the usual reading, FibonacciLine yields two defaults
            // and Trendlines yields two of its four.
            var tools = _toolToOptions.TryGetValue(toolType, out defaultOptions)
                            ? defaultOptions.Values
                                  .Where(opt => (opt.ClassificationDescriptor.Affinities & ConfigurationOptionAffinities.ToolType) == ConfigurationOptionAffinities.ToolType)
                                  .Select(map => map.DefaultOption)
                            : Enumerable.Empty<ConfigurationOption>();
            // The returned query is deferred. The filter and the DefaultOption reads run when the
            // caller enumerates it, not here. A caller who holds the sequence and enumerates it
            // after SetDefaultOptions has run sees the new defaults, and enumerating it twice
            // reads the maps twice.
            return tools;
        }

        /// <summary>
        /// Sets the default options for configuration options that are only tool options.
        /// </summary>
        /// <param name="toolType">The type of tool.</param>
        /// <param name="configOptions">The configuration options to set the default options from.</param>
        public void SetDefaultOptions(DrawingTools toolType, IEnumerable<ConfigurationOption> configOptions)
        {
            // Only configOptions is guarded. The tool value is an enum and needs no null check. If
            // the rewriter is not used, a null collection makes the foreach below throw a
            // NullReferenceException, and only after the tool lookup has already succeeded.
            Contract.Requires(configOptions != null);
            // TryGetValue fills this variable with the tool's registered maps, which are the same
            // shared map objects all other methods use.
            OrderedDictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap> defaultOptions;
            // An unknown tool is rejected before any option is looked at. That leaves the method
            // all-or-nothing with respect to the tool check, though not with respect to the
            // individual options.
            if (_toolToOptions.TryGetValue(toolType, out defaultOptions))
            {
                // Options are applied in the order given. If two options carry equal descriptors,
                // the later one's assignment wins, because each assignment overwrites the previous
                // one.
                foreach (var opt in configOptions)
                {
                    // The variable is reset to null on every pass so that a failed lookup can
                    // never leave the previous option's map in place. The TryGetValue out
                    // parameter assigns it again in any case.
                    ConfigurationOptionAttributeMap configurationOptionDefaults = null;
                    // An option is skipped silently when its descriptor matches no map of this
                    // tool, or when the map's affinities equal ToolInstance exactly. The test is
                    // an exact equality and not a bit test. For example, the Trendlines FirstPoint
                    // entry, classified ToolInstance alone, keeps its default, while its
                    // SeriesLineOptions entry, classified ToolType | ToolInstance, accepts the new
                    // one.
                    if (defaultOptions.TryGetValue(opt.Descriptor, out configurationOptionDefaults)
                        && configurationOptionDefaults.ClassificationDescriptor.Affinities != ConfigurationOptionAffinities.ToolInstance)
                    {
                        // The whole option object replaces the map's DefaultOption, and the stored
                        // maps are shared. Every later GetDefaultOptions call for this tool
                        // returns it, as does any other code reading that map's DefaultOption. The
                        // export is a shared part, so within one composition container all
                        // importers see the change.
                        configurationOptionDefaults.DefaultOption = opt;
                    }
                }
            }
            else
            {
                // The exception has no message. Callers see only the type, NotSupportedException,
                // as the sign that the tool has no option table.
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Gets a descriptor to classify an option type for a particular tool, given an ID.
        /// </summary>
        /// <param name="descriptor">The definition of the option.</param>
        /// <returns>A <see cref="ConfigurationOptionClassificationDescriptor"/> instance containing the classification.</returns>
        public ConfigurationOptionClassificationDescriptor GetOptionClassification(ConfigurationOptionDescriptor descriptor)
        {
            // The descriptor supplies both the tool and the key. Without the rewriter, a null
            // descriptor fails on the ToolType read just below, with a NullReferenceException.
            Contract.Requires(descriptor != null);
            // The descriptor's own tool type chooses the dictionary. A descriptor must therefore
            // name the same tool its map was registered under, or the lookup below misses.
            var toolType = descriptor.ToolType;
            // TryGetValue fills this variable with the tool's registered maps, in registration
            // order.
            OrderedDictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap> options;
            // A tool without a table falls through to the Unclassified result at the end, rather
            // than throwing as the Generate methods do.
            if (_toolToOptions.TryGetValue(toolType, out options))
            {
                // The variable holds the registered map for the descriptor, if there is one. On a
                // miss it is left null.
                ConfigurationOptionAttributeMap currentOption;
                // The boolean result is ignored. The code relies on a miss leaving currentOption
                // null, and the null test that follows handles that case.
                options.TryGetValue(descriptor, out currentOption);
                // A descriptor that is unknown for a registered tool gets the same Unclassified
                // answer as an unregistered tool, so callers cannot tell the two cases apart from
                // the result.
                if (currentOption == null)
                {
                    // Unclassified is a shared static result. It is the only answer here that does
                    // not carry an ordinal taken from the table.
                    return ConfigurationOptionClassificationDescriptor.Unclassified;
                }
                // The stored classification is used with its ordinal replaced by the descriptor's
                // position in the tool's ordered dictionary, in place of the 0 written in the
                // catalogue. For Average, the SupportsStdDevSeriesLineOptions map is the fourth
                // registered, so it reports category Formatting, name Standard Deviation and the
                // ordinal IndexOfKey gives for that fourth position.
                var classification = currentOption.ClassificationDescriptor.With(
                    ordinal: options.IndexOfKey(descriptor));
                // The returned classification has its category and name taken from the catalogue
                // and its ordinal taken from registration order.
                return classification;
            }

            // This path is reached only when the descriptor's tool has no table.
            return ConfigurationOptionClassificationDescriptor.Unclassified;
        }

        /// <summary>
        /// Extracts configuration options from existing FDSchart attribute pair collection.
        /// </summary>
        /// <param name="toolType">The type of drawing tool to parse attributes for.</param>
        /// <param name="attributePairs">
        /// An enumerable collection of <see cref="KeyValuePair{T1,T2}"/> instances to extract configuration options from. Must not be <see langword="null"/>.
        /// </param>
        /// <param name="currentOptions">Any existing options that exist.</param>
        /// <returns>
        /// An enumerable collection of <see cref="ConfigurationOption"/> instances generated from the <paramref name="attributePairs"/>. Cannot return <see langword="null"/>.
        /// </returns>
        public IEnumerable<ConfigurationOption> GenerateOptionsFromAlvatecChartAttributes(
            DrawingTools toolType,
            IDictionary<string, string> attributePairs,
            IEnumerable<ConfigurationOption> currentOptions)
        {
            // The attribute pairs are copied into a new dictionary before use. Without the
            // rewriter, a null argument fails at that copy with an ArgumentNullException, which is
            // raised by LINQ's ToDictionary.
            Contract.Requires(attributePairs != null);
            // The current options supply each map's previous value. They are indexed by descriptor
            // before the loop, which is where a null sequence would fail.
            Contract.Requires(currentOptions != null);
            // The result list is always created, so the method returns a non-null list. It may be
            // empty for a known tool when every map returns null.
            Contract.Ensures(Contract.Result<IEnumerable<ConfigurationOption>>() != null);

            // The tool check comes first. An unknown tool therefore throws before either input
            // collection is read.
            if (!_toolToOptions.ContainsKey(toolType))
            {
                // The exception carries no message. Callers see the exception type alone, the same
                // one that SetDefaultOptions throws for an unknown tool.
                throw new NotSupportedException();
            }

            // Options are added in map order: the registered maps in registration order, then the
            // unmanaged map last. The result list therefore has a stable order that follows the
            // catalogue.
            var result = new List<ConfigurationOption>();
            // ToDictionary without a comparer uses the default string comparer. Attribute lookups
            // inside the maps are therefore case-sensitive even if the caller's dictionary was
            // built case-insensitive. The maps also work on this copy rather than on the caller's
            // dictionary.
            var actualAttributes = attributePairs.ToDictionary(attr => attr.Key, attr => attr.Value);
            // TryGetValue fills this variable with the registered maps for the tool.
            OrderedDictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap> optionMaps;
            // After the guard above, this lookup always finds the tool, so in practice the body
            // always runs.
            if (_toolToOptions.TryGetValue(toolType, out optionMaps))
            {
                // The options are keyed by descriptor, and only each option's Value is kept.
                // ToDictionary throws ArgumentException if two current options have equal
                // descriptors, and it also throws if a descriptor is null. A caller passing
                // duplicates therefore gets an exception rather than a merge.
                var currentOptionDictionary = currentOptions.ToDictionary(option => option.Descriptor, option => option.Value);
                //// Use an UnmanagedAttributeMap to do the final attribute map.
                var unmanagedMap = new UnmanagedAttributeMap(new ConfigurationOptionDescriptor("UnmanagedAttributes", toolType, ConfigurationOptionType.AttributeBag), ConfigurationOptionClassificationDescriptor.Unclassified);
                // Enumerable.Append places the per-call unmanaged map after all registered maps.
                // It is always visited last, after every registered map for the tool. The
                // registered dictionary itself is left unchanged.
                foreach (var optionMap in System.Linq.Enumerable.Append(optionMaps.Values, unmanagedMap))
                {
                    // This holds the previous value of the option for the map being visited, or
                    // null when the caller supplied none.
                    object opt;
                    // On a miss, opt stays null, so a map with no current option receives null as
                    // its previous value. A current option whose descriptor equals the unmanaged
                    // map's descriptor is handed to that map in the same way.
                    currentOptionDictionary.TryGetValue(optionMap.Descriptor, out opt);
                    // Each map receives the full attribute copy and the previous value, and may
                    // return null. For example, a Rectangle call with no current options visits
                    // its two registered maps and then the unmanaged map, passing null as the
                    // previous value each time.
                    var configOption = optionMap.GetConfigurationOption(actualAttributes, opt);
                    // A null result means the map produced no option for these attributes. It is
                    // dropped rather than added as an empty entry.
                    if (configOption != null)
                    {
                        // The result list is a new list created on each call. The caller's input
                        // collections are never modified.
                        result.Add(configOption);
                    }
                }
            }

            // The list is returned as an IEnumerable. It is already fully built, so enumerating it
            // again does not call the maps again.
            return result;
        }

        /// <summary>
        /// Extracts FDSchart attributes from existing <see cref="ConfigurationOption"/> instances.
        /// </summary>
        /// <param name="toolType">The type of drawing tool to parse attributes for.</param>
        /// <param name="optionCollection">
        /// An enumerable collection of <see cref="ConfigurationOption"/> instances to extract configuration options from. Must not be <see langword="null"/>.
        /// </param>
        /// <returns>An enumerable collection of <see cref="KeyValuePair{T1,T2}"/> instances generated from the
        /// <paramref name="optionCollection"/>. Cannot return <see langword="null"/>.</returns>
        public IDictionary<string, string> GenerateAlvatecChartAttributesFromOptions(DrawingTools toolType, IEnumerable<ConfigurationOption> optionCollection)
        {
            // The options are enumerated below. Without the rewriter, a null collection fails at
            // the foreach with a NullReferenceException, after the tool check.
            Contract.Requires(optionCollection != null);
            // The attribute dictionary is created before any branch, so the method returns a
            // non-null dictionary. An empty one comes back when no option matches a map.
            Contract.Ensures(Contract.Result<IDictionary<string, string>>() != null);

            // An unknown tool throws before the options are read, matching the reverse conversion.
            if (!_toolToOptions.ContainsKey(toolType))
            {
                // The exception has no message, the same as the other tool guards in this class.
                throw new NotSupportedException();
            }

            // This dictionary collects the output. It uses the default comparer, so keys that
            // differ only in case stay separate entries.
            var actualAttributes = new Dictionary<string, string>();
            // TryGetValue fills this variable with the registered maps for the tool.
            OrderedDictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap> optionMaps;
            // After the guard above, this lookup always finds the tool.
            if (_toolToOptions.TryGetValue(toolType, out optionMaps))
            {
                // The tool's entries are copied into a plain dictionary so that the per-call
                // unmanaged map can be added without changing the shared registered table.
                // Registration order is not needed here, because the loop below follows the
                // caller's option order instead.
                var tempOptionMap = new Dictionary<ConfigurationOptionDescriptor, ConfigurationOptionAttributeMap>(optionMaps);
                // A new descriptor is created on each call with the fixed id UnmanagedAttributes
                // and type AttributeBag. An incoming option whose descriptor compares equal to it
                // is routed to the unmanaged map.
                var unmanagedMapDescriptor = new ConfigurationOptionDescriptor("UnmanagedAttributes", toolType, ConfigurationOptionType.AttributeBag);
                // The unmanaged map is fresh on each call, so it holds no state between calls. If
                // a tool's table ever registered a descriptor equal to this one, the Add that
                // follows would throw ArgumentException.
                var unmanagedMap = new UnmanagedAttributeMap(unmanagedMapDescriptor, ConfigurationOptionClassificationDescriptor.Unclassified);

                //// Add the map for attributes that no option manages to the temp option map.
                tempOptionMap.Add(unmanagedMapDescriptor, unmanagedMap);
                // The options drive the loop in the order the caller gives them, not in
                // registration order. Options whose descriptor matches no map, neither a
                // registered one nor the unmanaged one, are skipped without error.
                foreach (var opt in optionCollection)
                {
                    // The variable is reset for each option so that a failed lookup cannot reuse
                    // the previous option's map.
                    ConfigurationOptionAttributeMap optMap = null;

                    //// If the option exists in the option collection and is explicitly known, generate the list of attributes for it.
                    if (tempOptionMap.TryGetValue(opt.Descriptor, out optMap))
                    {
                        // Each map turns its option into zero or more attribute name-value pairs,
                        // and this loop copies all of them into the output.
                        foreach (var attributes in optMap.GetAttributeKeyValue(opt))
                        {
                            // Assignment through the indexer overwrites instead of throwing. If
                            // two options emit the same attribute name, the option that comes
                            // later in optionCollection determines the final value. For example,
                            // options A then B, both emitting SeriesFGWidth, leave B's value.
                            actualAttributes[attributes.Key] = attributes.Value;
                        }
                    }
                }
            }

            // The returned dictionary is a new object on each call. It contains only the
            // attributes the matched maps emitted, so it is empty when no option matched.
            return actualAttributes;
        }
        #endregion IDrawingToolConfigurationOptionService Members
    }
}
