/*
 * Two yield measures numbered 4 and 5, so default(SpreadOption), which is zero, names no member.
 */
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.General
{
    public enum SpreadOption
    {
        [Description("Yield to Maturity")]
        YieldMaturity = 4,
        [Description("Yield to Worst")]
        YieldWorst = 5
    }

}
