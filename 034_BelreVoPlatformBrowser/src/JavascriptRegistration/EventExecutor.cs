namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Defines execution of JavaScript for registered widgets.
    /// </summary>
    public interface EventExecutor
    {
        /// <summary>
        /// Executes an event on registered <see cref="IWidgetDataP"/> instances. If there is nothing registered for <paramref name="eventName"/>, then no event is executed.
        /// </summary>
        /// <param name="eventName"></param>
        void Execute(string eventName);

        /// <summary>
        /// Executes the OnSymbolsChanged event.
        /// </summary>
        /// <param name="symbols"></param>
        void OnSymbolsChanged(ActiveSymbols symbols);

        /// <summary>
        /// Executes the OnPrint event.
        /// </summary>
        void OnPrint();
    }
}
