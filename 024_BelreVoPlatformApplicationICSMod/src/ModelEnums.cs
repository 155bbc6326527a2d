/*
 * Collects small model enums and one delegate. Several enums carry DisplayDescription attributes
 * that point at ModelResources, some also carry Description attributes, and two use custom JSON
 * converters.
 */
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model
{
    [JsonConverter(typeof(EnumJsonConverter<AlternatingBackgroundMode>))]
    public enum AlternatingBackgroundMode
    {
        [DisplayDescription("None", typeof(ModelResources))] [Description("None")] None = 0,
        [DisplayDescription("Auto", typeof(ModelResources))] [Description("Auto")] Auto = 1,
        [DisplayDescription("Custom", typeof(ModelResources))] [Description("Custom")] Custom = 2
    }

    public enum AuxilaryInfoType
    {
        Base = 0,
        ValuationLine = 1
    }

    /// <summary>
    /// These are flags over uint, so modes combine bitwise: Absolute | Index is 3. AllModes sets
    /// all 32 bits, so it contains every mode.
    /// </summary>
    [System.Flags]
    public enum DrawingChartModes : uint
    {
        None = 0,
        Absolute = 1,
        Index = 2,
        Relative = 4,
        YTM = 8,
        YTW = 16,
        AllModes = uint.MaxValue
    }

    public enum MockTickMode
    {
        DefaultValues = 0,
        TickListThenStop = 1,
        RepeatingTickList = 2,
        RepeatingTickListWhenNewSubscriptionMade = 3
    }

    public enum PerShareValuationDenominatorType
    {
        [DisplayDescription("PerShareLatest", typeof(ModelResources))] ParentSeries = 0,
        [DisplayDescription("PerShareCustom", typeof(ModelResources))] Value = 1
    }

    public delegate void SeriesCollectionUpdatedHandler();

    public enum SeriesDrawingToolType
    {
        NotSeries = 0,
        SingleSeriesTool = 1,
        MultiSeriesTool = 2
    }

    /// <summary>
    /// The Description values are the numeric strings "0" to "2" rather than names, and JSON goes
    /// through TitleColorOptionsTypeConverter. The display keys differ from the member names:
    /// Styleset shows Default and Series shows FollowStyleset.
    /// </summary>
    [JsonConverter(typeof(TitleColorOptionsTypeConverter))]
    public enum TitleColorOptions
    {
        [DisplayDescription("Default", typeof(ModelResources))] [Description("0")] Styleset = 0,
        [DisplayDescription("FollowStyleset", typeof(ModelResources))] [Description("1")] Series = 1,
        [DisplayDescription("SpecificColor", typeof(ModelResources))] [Description("2")] SpecificColor = 2
    }
}
