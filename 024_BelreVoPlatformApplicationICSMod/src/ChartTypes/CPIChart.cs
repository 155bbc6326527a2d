/*
 * Declares two enums whose members each carry an XMLName attribute holding the member's own
 * spelling: one picks whether a relative value comes from a plot or a custom benchmark, the other
 * how that value is derived.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using Microsoft.Win32;
using Newtonsoft.Json;
// ReSharper disable InconsistentNaming

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes
{
    public enum RelativeIdentifierType
    {
        [XMLName("Plot")]
        Plot,
        [XMLName("CustomBenchmark")]
        CustomBenchmark
    }

    public enum RelativeValueType
    {
        [XMLName("UseIndexValueAndDate")]
        UseIndexValueAndDate,
        [XMLName("DivideByBenchmark")]
        DivideByBenchmark,
        [XMLName("SubtractbyBenchmark")]
        SubtractbyBenchmark
    }
}
