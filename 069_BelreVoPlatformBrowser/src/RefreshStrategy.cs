namespace BelreVo.Platform.Browser
{
    using JavascriptRegistration;

    /// <summary>
    /// Implementations choose how a refreshed window receives the new symbols.
    /// </summary>
    public interface RefreshStrategy
    {
        /// <summary>
        /// Instructs the instantaite implementor of the Refresh interface to launch 
        /// a refreshed instance of the associated browser window passing the new symbols through a 
        /// strategy specific type of call.
        /// </summary>
        /// <param name="symbols">The new symbols for the browser to be aware of represented by a JSO - see setSymbols in System.js and ActiveSymbols</param>
        void Refresh(ActiveSymbols symbols);
        /// <summary>
        /// User-started variant of Refresh, with the same symbols argument.
        /// </summary>
        void RefreshFromUserInteraction(ActiveSymbols symbols);
    }

    /// <summary>
    /// The URL parts a refresh strategy uses to build the full app URL.
    /// </summary>
    public interface RefreshStrategyOptions
    {
        string BaseUrl { get; }
        string OptionalQueries { get; }
        string CommandType { get; }

        string GetFullAppUrl();
    }
}
