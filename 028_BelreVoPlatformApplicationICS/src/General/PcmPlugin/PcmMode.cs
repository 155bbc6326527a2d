namespace BelreVo.Platform.Application.ICS.General.PcmPlugin
{
    /// <summary>
    /// The member names are kept exactly as written because the enum names may be matched as
    /// strings.
    /// </summary>
    public enum PcmMode
    {
        // individual point for a given set of dates
        ABS_SINGLE_POINT,
        // how much a given set changes between dates, necessitates two tickers
        ABS_SINGLE_RANGE,
        // compare sets of series independent or relative to a base, includes a non-series import ticker
        ABS_MUTLI,
        // compare sets of series against one or more bases
        IND_REL
    }
}
