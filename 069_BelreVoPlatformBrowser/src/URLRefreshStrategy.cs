/*
 * Refreshes by loading a URL built from a prefix, the comma-joined active tickers and a suffix.
 * When the options give neither prefix nor suffix, the prefix is derived from the application URL
 * and the locale.
 */
using System;
using System.Linq;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class URLRefreshStrategy : RefreshStrategy
    {
        private readonly AxBrowserMpFunctions AxBrowserMp;
        private readonly RefreshStrategyOptions options;
        public URLRefreshStrategy(AxBrowserMpFunctions AxBrowserMp, RefreshStrategyOptions options)
        {
            this.AxBrowserMp = AxBrowserMp;
            this.options = options;            
        }

        public void Refresh(ActiveSymbols symbols)
        {
            AxBrowserMp.LoadUrl(GetUrlRefreshCmd(symbols));
        }

        public void RefreshFromUserInteraction(ActiveSymbols symbols)
        {
            Refresh(symbols);
        }

        private string GetUrlRefreshCmd(ActiveSymbols activeSymbols)
        {
            string prefix = options.BaseUrl;
            string suffix = options.OptionalQueries;

            // The default applies only when both are null; if just one is null, StringBuilder
            // treats it as empty.
            if (prefix == null && suffix == null)
            {
                prefix = CreateDefaultUrl(activeSymbols != null ? activeSymbols.Locale : "");
            }

            var url = new System.Text.StringBuilder(prefix);
            if (activeSymbols != null)
            {
                var symbolsStr = string.Join(",", activeSymbols.Tickers.ToArray());
                // Spaces become '+' before escaping, and EscapeUriString leaves '+' and ','
                // intact, so the tickers ["AB C", "XY"] yield "AB+C,XY".
                url.Append(Uri.EscapeUriString(symbolsStr.Replace(' ', '+')));
            }
            url.Append(suffix);

            return url.ToString();
        }

        private string CreateDefaultUrl(string locale)
        {
            string appUrl = options.GetFullAppUrl();

            var defaultUrl = new System.Text.StringBuilder(appUrl);
            // Contains('?') is the LINQ character search. An app URL that already has a query gets
            // '&', so "app?x=1" with locale "en" becomes "app?x=1&locale=en&symbols=", ready for
            // the tickers.
            defaultUrl.Append(appUrl.Contains('?') ? "&" : "?");
            defaultUrl.Append("locale=");
            defaultUrl.Append(locale);
            defaultUrl.Append("&symbols=");

            return defaultUrl.ToString();
        }
    }
}
