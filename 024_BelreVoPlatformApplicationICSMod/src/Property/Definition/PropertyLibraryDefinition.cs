/*
 * Defines two enums for chart properties, the kind of identifier a property's formula uses and the
 * kind of result it gives, each member with a human-readable Description.
 */
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    public enum FdsChartPropertyIdType
    {
        [Description("Primary ID")]
        PrimaryId,

        [Description("Relative ID")]
        RelativeId,

        /// <summary>
        /// None comes third, so it is not the default; an unset FdsChartPropertyIdType is
        /// PrimaryId.
        /// </summary>
        [Description("None")]
        None,

        [Description("Not a Formula")]
        NotAFormula,

        [Description("Series ID")]
        SeriesId,

        [Description("Custom ID")]
        CustomId
    }

    public enum FdsChartPropertyResultType
    {
        /// <summary>
        /// First member, so an unset FdsChartPropertyResultType is String.
        /// </summary>
        [Description("String")]
        String,

        [Description("Decimal")]
        Decimal,

        [Description("Price")]
        Price,

        [Description("Date")]
        Date,

        [Description("Time")]
        Time,

        [Description("Integer")]
        Integer,

        /// <summary>
        /// Unlike the other members, this Description is written in upper case.
        /// </summary>
        [Description("ALVATECChart")]
        ALVATECChart,

        [Description("PriceChange")]
        PriceChange,

        [Description("PercentagePriceChange")]
        PercentagePriceChange,

        [Description("PeriodPercentageChange")]
        PeriodPercentageChange,

        [Description("PeriodHigh")]
        PeriodHigh,

        [Description("PeriodLow")]
        PeriodLow
    }
}
