/*
 * Returns the locale by reading LocalExchange from the BrowserWindow given at construction, on
 * every call.
 */
namespace BelreVo.Platform.Browser
{
    public class LocaleDelegateImpl : LocaleDelegate
    {
        private readonly BrowserWindow window;
        public LocaleDelegateImpl(BrowserWindow window)
        {
            this.window = window;
        }

        public string GetLocale()
        {
            return this.window.LocalExchange;
        }
    }
}
