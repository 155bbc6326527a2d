using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Tells whether a portfolio update came from page script or from a broadcast.
    /// </summary>
    public enum PortfolioSource
    {
        JAVASCRIPT,
        BROADCAST,

        /// <summary>
        /// The names the browser window and its application give the page and the host.
        /// </summary>
        BROWSER = JAVASCRIPT,
        Set = BROADCAST
    }

    /// <summary>
    /// Portfolios are passed as string-keyed maps, together with their source.
    /// </summary>
    public interface CurrentPortfolioDelegate
    {
        List<Dictionary<string, object>> GetPortfolios();
        void SetPortfolios(IEnumerable<Dictionary<string, object>> portfoliosAsMaps, PortfolioSource source);
        string GetPortfolioBroadcastMode();
        event Action<IEnumerable<Dictionary<string, object>>, PortfolioSource>? PortfoliosUpdated;
    }
}
