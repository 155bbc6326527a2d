namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Indicates the source of a symbol change.
    ///
    /// Are used when calling <see cref="ActiveSymbols.Set(SymbolSource, string, int)"/>
    /// and <see cref="ActiveSymbolsImpl.UpdateManager(UpdateManager[])"/>.
    ///
    /// Are also stored in <see cref="OnSymbolsChangedArgs.Source"/>.
    /// </summary>
    public enum SymbolSource
    {
        /// <summary>
        /// Indicates a <see cref="SymbolSource"/> that is from javascript e.g. via <see cref="IWidgetDataP.setInputSymbol(string, string)"/>.
        /// </summary>
        JAVASCRIPT,

        /// <summary>
        /// Indicates a <see cref="SymbolSource"/> that is from Broadcast e.g. via <see cref="OnSymbolsChangedArgs.UpdateManagers"/>.
        /// </summary>
        BROADCAST,

        /// <summary>
        /// Indicates a <see cref="SymbolSource"/> that is from the widget e.g. via <see cref="ActiveSymbols.Set(SymbolSource, string, int)"/>.
        /// </summary>
        WIDGET,

        /// <summary>
        /// The name 010's toolbar gives the identifier widget's changes.
        /// </summary>
        IdWidget = WIDGET
    }
}
