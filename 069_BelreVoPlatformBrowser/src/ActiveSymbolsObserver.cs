/*
 * Callback contract that receives an ActiveSymbols value through OnSymbolsChanged.
 */
namespace BelreVo.Platform.Browser
{
    using JavascriptRegistration;

    public interface ActiveSymbolsObserver
    {
        void OnSymbolsChanged(ActiveSymbols activeSymbols);
    }
}
