namespace BelreVo.LEO.CoiHook.RefreshUtilities
{
    /// <summary>
    /// The actions of the usage events a refresh logs (RefreshLogs.LogUsage).
    /// </summary>
    static class TelemetryEventTypes
    {
        public const string FilterSaverWarning = "FilterSaverWarning";
    }
}
