namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Simple factory to construct the appropriate <see cref="JSEventBuilder"/> for OnSymbolChanged events.
    /// </summary>
    public class JSOnSymbolsChangedBuilderFactory
    {
        /// <summary>
        /// Creates a <see cref="JSEventBuilder"/> for OnSymbolChanged events.
        /// Will return instances of <see cref="JSOnSymbolsChangedRefreshCmdBuilder"/> if <see cref="EventExecutorOptions"/> <paramref name="options"/> has refresh
        /// commands.
        /// Otherwise, will return an instance of <see cref="JSOnSymbolsChangedBuilder"/>.
        /// </summary>
        public static JSEventBuilder Create(EventExecutorOptions options, ActiveSymbols symbols)
        {
            // Refresh commands take precedence: when they are present, the basic onSymbolsChanged
            // event script is not built at all.
            if (options.HasRefreshCommands())
            {
                // Prefix and suffix are passed in as given; the builder wraps them around the JSON
                // unchanged.
                return new JSOnSymbolsChangedRefreshCmdBuilder(options.RefreshCmdPrefix, options.RefreshCmdSuffix, symbols);
            }
            return new JSOnSymbolsChangedBuilder(symbols);
        }
    }
}
