/*
 * Declares the contract of a series color setting, comparable for equality, that names its
 * style-set role per draw style, checks whether it suits a series under a draw style, gives color
 * transformation parameters and produces a serialization proxy; the enum of setting kinds is
 * serialized to JSON through EnumTypeDescriptionJsonConverter.
 */
#region

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using Newtonsoft.Json;
using System;
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;

#endregion

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings
{
    public interface ISeriesColorSetting : IEquatable<ISeriesColorSetting>
    {
        /// <summary>
        /// The associated style set role name for a given <see cref="IcsDrawStyle"/>.  This will most likely be
        /// the same name across all draw styles.
        /// </summary>
        /// <param name="drawStyle">A <see cref="IcsDrawStyle"/> value.</param>
        /// <returns>A style set role name.</returns>
        string AssociatedRoleName(IcsDrawStyle drawStyle);

        ColorSettingType ColorSettingType { get; }

        /// <summary>
        /// Takes the desired draw style as well as the series, so validity is judged per draw style
        /// and not for the series alone.
        /// </summary>
        bool IsSettingValidForSeries(ICS_Series series, IcsDrawStyle desiredDrawStyle);

        ColorParameters GetTransformationParameters(IcsDrawStyle seriesDrawStyle);

        SeriesColorSettingSerializationProxy CreateSerializationProxy();
    }

    /// <summary>
    /// Description and DisplayDescription don't always match the member name: OffHour displays as
    /// PrePostMarket and ActualEstimates is described as "Act vs Est", so renaming a member leaves
    /// those strings unchanged.
    /// </summary>
    [JsonConverter(typeof (EnumTypeDescriptionJsonConverter<ColorSettingType>))]
    public enum ColorSettingType
    {
        /// <summary>
        /// Uses a single color.
        /// </summary>
        [Description("Solid")]
        [DisplayDescription("Solid", typeof(SeriesColorSettingResources))]
        Solid = 0,

        /// <summary>
        /// Continues from Solid = 0, so AlternatingDays is 1 and the rest follow in order;
        /// inserting a member would shift the numbers of every member after it.
        /// </summary>
        [DisplayDescription("AlternatingDays", typeof(SeriesColorSettingResources))]
        [Description("AlternatingDays")]
        AlternatingDays,

        [DisplayDescription("PrePostMarket", typeof(SeriesColorSettingResources))]
        [Description("OffHour")]
        OffHour,

        [DisplayDescription("UpDown", typeof(SeriesColorSettingResources))]
        [Description("UpDown")]
        UpDown,

        [DisplayDescription("Up / Down (Legacy)", typeof(SeriesColorSettingResources))]
        [Description("LegacyUpDown")]
        LegacyUpDown,

        [DisplayDescription("Act / Est", typeof(SeriesColorSettingResources))]
        [Description("Act vs Est")]
        ActualEstimates
    }
}
