/*
 * Lists the technical-indicator settings a chart can carry, each tagged with two attributes: a
 * DisplayDescription naming an entry in TechnicalParameterResources plus that resource type, and a
 * System.ComponentModel Description holding an "ICS$"-prefixed key string. Several members share
 * one resource entry, such as NumberOfDays or NumberOfPeriods, so their display text can match
 * while their Description keys differ.
 */
using BelreVo.Platform.Application.ICS.General;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Model.TechnicalParameters
{
    /// <summary>
    /// Members have no explicit values, so they number from 0 in declaration order, from Unknown =
    /// 0 to DTE = 21. Inserting or reordering members shifts the number of every later member.
    /// </summary>
    public enum TechnicalParameters
    {
        /// <summary>
        /// Unknown is 0, so it is the value of a default or uninitialized TechnicalParameters
        /// variable.
        /// </summary>
        [DisplayDescription(nameof(TechnicalParameterResources.Unknown), typeof(TechnicalParameterResources)), Description("Unknown")]
        Unknown,
        /// <summary>
        /// The three simple moving averages share the NumberOfDays resource and differ only by the
        /// 1, 2 or 3 suffix on their Description key.
        /// </summary>
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfDays), typeof(TechnicalParameterResources)), Description("ICS$MOVING_AVERAGE_1")]
        MovingAverage1,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfDays), typeof(TechnicalParameterResources)), Description("ICS$MOVING_AVERAGE_2")]
        MovingAverage2,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfDays), typeof(TechnicalParameterResources)), Description("ICS$MOVING_AVERAGE_3")]
        MovingAverage3,
        /// <summary>
        /// Volume moving average uses NumberOfPeriods rather than NumberOfDays, unlike the price
        /// moving averages above it.
        /// </summary>
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfPeriods), typeof(TechnicalParameterResources)), Description("ICS$VOL_MOVING_AVERAGE")]
        VolumeMovingAverage,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfDays), typeof(TechnicalParameterResources)), Description("ICS$MONEY_FLOW")]
        MoneyFlow,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfDays), typeof(TechnicalParameterResources)), Description("ICS$PRICE_ROC")]
        PriceROC,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfPeriods), typeof(TechnicalParameterResources)), Description("ICS$RELATIVE_STRENGTH_INDEX")]
        RelativeStrengthIndex,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfPeriods), typeof(TechnicalParameterResources)), Description("ICS$WILLIAMS_R")]
        WilliamsR,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfDays), typeof(TechnicalParameterResources)), Description("ICS$BOLLINGER_WINDOW")]
        BollingerWindow,
        /// <summary>
        /// Bollinger bands take two settings: the window above, measured in days, and this
        /// standard-deviation setting with its own resource entry.
        /// </summary>
        [DisplayDescription(nameof(TechnicalParameterResources.StandardDeviation), typeof(TechnicalParameterResources)), Description("ICS$BOLL_STD_DEV")]
        BollingerStandardDeviation,
        /// <summary>
        /// The three MACD members, ShorterEMA, LongerEMA and Signal, each have their own resource
        /// entry.
        /// </summary>
        [DisplayDescription(nameof(TechnicalParameterResources.ShorterEMA), typeof(TechnicalParameterResources)), Description("ICS$MACD_SHORT")]
        MACDShort,
        [DisplayDescription(nameof(TechnicalParameterResources.LongerEMA), typeof(TechnicalParameterResources)), Description("ICS$MACD_LONGER")]
        MACDLonger,
        [DisplayDescription(nameof(TechnicalParameterResources.Signal), typeof(TechnicalParameterResources)), Description("ICS$MACD_SIGNAL")]
        MACDSignal,
        /// <summary>
        /// The three stochastic members have separate resource entries for K periods, K slowing
        /// periods and D periods.
        /// </summary>
        [DisplayDescription(nameof(TechnicalParameterResources.KPeriods), typeof(TechnicalParameterResources)), Description("ICS$STOCH_OSCIL")]
        StochOscil,
        [DisplayDescription(nameof(TechnicalParameterResources.KSlowingPeriods), typeof(TechnicalParameterResources)), Description("ICS$STOCH_K")]
        StochK,
        [DisplayDescription(nameof(TechnicalParameterResources.DPeriods), typeof(TechnicalParameterResources)), Description("ICS$STOCH_D")]
        StochD,
        [DisplayDescription(nameof(TechnicalParameterResources.Smoothing), typeof(TechnicalParameterResources)), Description("ICS$ADX_SMOOTHING")]
        ADXSmoothing,
        /// <summary>
        /// The exponential moving averages use NumberOfPeriods, while the simple moving averages
        /// use NumberOfDays.
        /// </summary>
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfPeriods), typeof(TechnicalParameterResources)), Description("ICS$EXP_MOVING_AVERAGE_1")]
        ExpMovingAverage1,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfPeriods), typeof(TechnicalParameterResources)), Description("ICS$EXP_MOVING_AVERAGE_2")]
        ExpMovingAverage2,
        [DisplayDescription(nameof(TechnicalParameterResources.NumberOfPeriods), typeof(TechnicalParameterResources)), Description("ICS$EXP_MOVING_AVERAGE_3")]
        ExpMovingAverage3,
        /// <summary>
        /// DTE is the last member, value 21, and its display entry is MoneynessPercent.
        /// </summary>
        [DisplayDescription(nameof(TechnicalParameterResources.MoneynessPercent), typeof(TechnicalParameterResources)), Description("ICS$DTE")]
        DTE,
    }
}
