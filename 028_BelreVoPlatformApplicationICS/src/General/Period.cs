/*
 * Lists period choices from OneDay through ThirtyYear, along with Mtd, Qtd, Ytd and Custom; Start,
 * which is the zero and default value, carries FeatureUnavailable.
 */
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General
{
    public enum Period
    {
        [FeatureUnavailable]
        Start,
        OneDay,
        TwoDay,
        ThreeDay,
        FiveDay,
        TenDay,
        FifteenDay,
        TwentyDay,
        Mtd,
        OneMonth,
        Qtd,
        ThreeMonth,
        FiveMonth,
        SixMonth,
        Ytd,
        OneYear,
        TwoYear,
        ThreeYear,
        FourYear,
        FiveYear,
        TenYear,
        FifteenYear,
        TwentyYear,
        ThirtyYear,
        Custom
    }
}
