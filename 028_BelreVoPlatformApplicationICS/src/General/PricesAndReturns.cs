/*
 * Defines the price-and-return data series that can be requested, with each value annotated with
 * its FQL code, its FDS formula, a type alias and, for some values, a model property name or an
 * availability flag. The extension methods in EnumExtensionMethods read these annotations:
 * TryGetTypeAlias and TryGetEnumFromTypeAlias convert between values and aliases, ToFqlValue
 * returns the FQL code, GetPropertyName returns the model property and IsFeatureAvailable checks
 * the availability flag. Warning 1591, the compiler warning for public members without XML
 * comments, is turned off for the whole file and turned back on at its end.
 */
#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.General {
  using ICS.Core;
  using System.ComponentModel;

  /// <summary>
  /// FQL based enumeration.
  /// Value mapped to the FQL expression: 'P_NO_SH'
  /// </summary>
  [System.ComponentModel.TypeConverter(typeof(EnumTypeConverter))]
  public enum PricesAndReturns {
    /// <summary>
    /// Aliases must be unique within this enum, because TryGetEnumFromTypeAlias throws
    /// InvalidOperationException on a duplicate alias when it builds its alias-to-value map for the
    /// type.
    /// </summary>
    [TypeAlias("NumberOfSharesTraded")]
    [FqlExpression("P_NO_SH")]
    [Fds("FF_VOL(,#FREQFF)")]
    NumberOfSharesTraded,
    [TypeAlias("DivYieldAnlzd")]
    [FqlExpression("P_DIVYD")]
    [Fds("FF_YLD_DVD_ANNUAL_IDX(ITEM_DVD1)")]
    DividendYieldAnalyzedData,
    [TypeAlias("NumberOfSharesOutstanding")]
    [FqlExpression("P_NO_SH_OUT")]
    [Fds("FF_SHS_O(,#FREQFF)")]
    NumberOfSharesOutstanding,
    /// <summary>
    /// GetPropertyName returns "CumulativeDividend" for this value; for values without a
    /// ModelProperty it returns an empty string.
    /// </summary>
    [TypeAlias("CumulativeDividend")]
    [FqlExpression("P_DVDX")]
    [Fds("FF_PX_DVD_1")]
    [ModelProperty("CumulativeDividend")]
    CumulativeDividend,
    [TypeAlias("RelativeToMSCIEafeIndex")]
    [FqlExpression("P_REL_MSCI_EAFE")]
    [Fds("FF_MSCI_PRC(EFAE)/#PRICE*100")]
    RelativeToMSCIEafeIndex,
    [TypeAlias("RelativeToMSCIWorldIndex")]
    [FqlExpression("P_REL_MSCI_WLD")]
    [Fds("FF_MSCI_PRC(WORLD)/#PRICE*100")]
    RelativeToMSCIWorldIndex,
    [TypeAlias("RelativeToMSCIAsiaExJapanIndex")]
    [FqlExpression("P_REL_MSCI_AXJP")]
    [Fds("FF_MSCI_PRC(AXJP)/#PRICE*100")]
    RelativeToMSCIAsiaExJapanIndex,
    /// <summary>
    /// The model property name differs from the enum name, so GetPropertyName yields "WeeksHigh52",
    /// not "FiftyTwoWeekHigh".
    /// </summary>
    [TypeAlias("52weekHigh")]
    [FqlExpression("P_52W_HI")]
    [Fds("FF_HIGH_YTD")]
    [ModelProperty("WeeksHigh52")]
    FiftyTwoWeekHigh,
    [TypeAlias("52weekLow")]
    [FqlExpression("P_52W_LOW")]
    [Fds("FF_LOW_YTD")]
    [ModelProperty("WeeksLow52")]
    FiftyTwoWeekLow,
    [TypeAlias("ADTV")]
    [FqlExpression("P_20DMA")]
    [Fds("FF_VOL_AVG_20(,DAY)")]
    AverageDailyTradingVolume,
    /// <summary>
    /// Alias lookups are exact dictionary matches, so the slash in "P/E" must appear in the alias
    /// string passed in.
    /// </summary>
    [TypeAlias("P/E")]
    [FqlExpression("P_PE")]
    [Fds("FE_PE_DIL_ANN/#PRICE")]
    [ModelProperty("PERatio")]
    PriceToEarnings,
    [TypeAlias("PEG")]
    [FqlExpression("P_PRICE_BOOK")]
    [Fds("FF_PX_TO_BV(FY0,-1YR)")]
    [ModelProperty("PriceToBookRatio")]
    PriceToBookRatio,
    [TypeAlias("PriceToSalesRatio")]
    [FqlExpression("P_PRICE_SALES")]
    [Fds("FF_PX_SALES")]
    [ModelProperty("PriceToSalesRatio")]
    PriceToSalesRatio,
    /// <summary>
    /// ToFqlValue reads the first FqlExpression attribute by index, so every value must keep one;
    /// here it returns "VOD_PRICE_CLOSE".
    /// </summary>
    [TypeAlias("ShareClosePrice")]
    [FqlExpression("VOD_PRICE_CLOSE")]
    [Fds("#PRICE")]
    [ModelProperty("PriceClose")]
    SharePriceClosePrice,
    [TypeAlias("ShareOpenPrice")]
    [FqlExpression("VOD_PRICE_OPEN")]
    [Fds("#OPEN")]
    [ModelProperty("PriceOpen")]
    SharePriceOpenPrice,
    [TypeAlias("ShareHighPrice")]
    [FqlExpression("VOD_PRICE_HIGH")]
    [Fds("#HIGH")]
    [ModelProperty("DailyHigh")]
    SharePriceHighPrice,
    [TypeAlias("ShareLowPrice")]
    [FqlExpression("VOD_PRICE_LOW")]
    [Fds("#LOW")]
    [ModelProperty("DailyLow")]
    SharePriceLowPrice,
    [TypeAlias("ClosePriceUnadjusted")]
    [FqlExpression("VOD_PRICE_CLOSE_NO_ADJ")]
    [Fds("FF_PRC_CLO")]
    SharePriceClosePriceUnadjusted,
    [TypeAlias("OpenPriceUnadjusted")]
    [FqlExpression("VOD_PRICE_OPEN_NO_ADJ")]
    [Fds("FF_PRC_OPN")]
    SharePriceOpenPriceUnadjusted,
    [TypeAlias("HighPriceUnadjusted")]
    [FqlExpression("VOD_PRICE_HIGH_NO_ADJ")]
    [Fds("FF_PRC_HI")]
    SharePriceHighPriceUnadjusted,
    [TypeAlias("LowPriceUnadjusted")]
    [FqlExpression("VOD_PRICE_LOW_NO_ADJ")]
    [Fds("FF_PRC_LO")]
    SharePriceLowPriceUnadjusted,
    /// <summary>
    /// FeatureUnavailable makes IsFeatureAvailable return false for this value, whose FDS value is
    /// an empty string.
    /// </summary>
    [TypeAlias("CurrentIntradayDomestic")]
    [FqlExpression("P_CIP_00")]
    [Fds("")]
    [FeatureUnavailable]
    CurrentIntradayDomestic,
    [TypeAlias("PlusMinusChangeIntradayDomestic")]
    [FqlExpression("P_PCT_CHG1_00")]
    [Fds("FF_CHG_D_PT_CUR_DIL()/FF_CUR_PRC()*100")]
    [ModelProperty("PercentChange")]
    PlusMinusChangeIntradayDomestic,
    [TypeAlias("NumberOfBondsTraded")]
    [FqlExpression("P_NO_BONDS")]
    [Fds("FI_FF_VOL")]
    [ModelProperty("NumberOfBondsTraded")]
    NumberOfBondsTraded,
  }
}

#pragma warning restore 1591
