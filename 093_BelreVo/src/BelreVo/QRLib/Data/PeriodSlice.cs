/*
 * Enumerates the preset date ranges and period granularities; SA_ViewModel derives start dates
 * from PeriodSlice values.
 */
namespace BelreVo.QRLib.Data
{
    enum PeriodSlice
    {
        e5Y,
        e10Y,
        e20Y,
        eFT,
        e1Y,
        e3Y,
        eMTD,
        eQTD,
        eYTD,
        eIPO,
    }
    enum PeriodType
    {
        eYear,
        eQuarter,
        eSemester,
    }

}
