using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Times one step of a browser's start; "info = N.NN seconds" is logged when it stops.
    /// </summary>
    public class BrowserTimer : LoggingTimer
    {
        public BrowserTimer(string info) : base(info)
        {
        }
    }

    public static class BrowserTimerFactory
    {
        public static BrowserTimer Create(string info)
        {
            return new BrowserTimer(info);
        }
    }
}
