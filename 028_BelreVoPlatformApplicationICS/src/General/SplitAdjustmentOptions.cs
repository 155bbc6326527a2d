/*
 * Two split choices, each with an English Description and a GeneralResources display key;
 * SplitAdjusted is the zero value.
 */
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General
{
    public enum SplitAdjustmentOptions
    {
        [Description("Split Adjusted")]
        [DisplayDescription("SplitAdjusted", typeof(GeneralResources))]
        SplitAdjusted, 
        [Description("Unsplit")]
        [DisplayDescription("Unsplit", typeof(GeneralResources))]
        Unsplit
    }
}
