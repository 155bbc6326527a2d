/*
 * Lists the statistics a report can apply, with fixed numeric values 0 to 4 and a display text
 * supplied through DescriptionAttribute.
 */
using BelreVo.QRLib.Data;
using System.ComponentModel;


namespace BelreVo.QRLib.Data
{
    public enum eStatsMethod
    {
        [DescriptionAttribute("None")]
        eNone = 0,
        [DescriptionAttribute("Sum")]
        eSum = 1,
        [DescriptionAttribute("Average")]
        eAvg = 2,
        [DescriptionAttribute("Weighted Average")]
        eWAvg = 3,
        [DescriptionAttribute("Median")]
        eMed = 4
    }
}
