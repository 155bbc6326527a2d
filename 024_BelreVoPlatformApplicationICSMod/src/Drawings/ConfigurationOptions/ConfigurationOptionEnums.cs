/*
 * Defines the flags for the scope a drawing-tool configuration option belongs to and the list of
 * option kinds; every option kind carries a Description string equal to its member name.
 */
using System;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    /// <summary>
    /// Marked Flags, so ToolType and ToolInstance combine: a value of 3 means both scopes and 0
    /// means neither.
    /// </summary>
    [Flags]
    public enum ConfigurationOptionAffinities
    {
        None = 0,
        ToolType = 1,
        ToolInstance = 2
    }

    public enum ConfigurationOptionType
    {
        /// <summary>
        /// First member, so it is the zero value an uninitialized ConfigurationOptionType takes.
        /// </summary>
        [Description("Unsupported")]
        Unsupported,
        [Description("DataPointComponent")]
        DataPointComponent,
        [Description("DataPointComponentWithDataTypes")]
        DataPointComponentWithDataTypes,
        [Description("RequiredSeriesLineOptions")]
        RequiredSeriesLineOptions,
        [Description("OptionalSeriesLineOptions")]
        OptionalSeriesLineOptions,
        [Description("StandardDeviationBandsLineOptions")]
        StandardDeviationBandsLineOptions,
        [Description("SeriesLineColor")]
        SeriesLineColor,
        [Description("SeriesFillColor")]
        SeriesFillColor,
        [Description("SeriesFillColorTransparencyOptions")]
        SeriesFillColorTransparencyOptions,
        [Description("ExtendLineDirection")]
        ExtendLineDirection,
        [Description("AttributeBag")]
        AttributeBag,
        [Description("ToggleOption")]
        ToggleOption,
        /// <summary>
        /// Obsolete counterpart of ToggleOption; it stays a distinct value with its own
        /// Description, and the compiler warns wherever it is used.
        /// </summary>
        [Obsolete]
        [Description("ToggableOption")]
        ToggableOption,
        [Description("ToggleDeviationMethodology")]
        ToggleDeviationMethodology,
        /// <summary>
        /// Same pattern as ToggableOption: an obsolete value kept as a separate member beside
        /// ToggleDeviationMethodology.
        /// </summary>
        [Obsolete]
        [Description("ToggableDeviationMethodology")]
        ToggableDeviationMethodology,
        [Description("SeriesFontOptions")]
        SeriesFontOptions,
        [Description("DecimalPrecision")]
        DecimalPrecision,
        [Description("ChangeOverRangeSeriesLineOptions")]
        ChangeOverRangeSeriesLineOptions,
        [Description("ToggleDecimalPrecision")]
        ToggleDecimalPrecision,
        [Description("FibonacciLevels")]
        FibonacciLevels,
        [Description("FibonacciLabels")]
        FibonacciLabels
    }
}
