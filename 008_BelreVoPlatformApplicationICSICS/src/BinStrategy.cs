/*
 * Bin strategy choices, each tagged with a Description equal to its own member name.
 */
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public enum BinStrategy {
        [Description("Last")]
        Last,
        [Description("First")]
        First,
        [Description("Max")]
        Max,
        [Description("Min")]
        Min,
        [Description("Accumulative")]
        Accumulative,
        [Description("RepeatFirstValue")]
        RepeatFirstValue
    }
}
