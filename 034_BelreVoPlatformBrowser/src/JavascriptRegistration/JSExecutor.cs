using BelreVo.Interop.Browser;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Interface for executing javascript. Should be implemented by all browsers wishing to support javascript events on widgets.
    /// </summary>
    public interface JSExecutor
    {
        /// <summary>
        /// Takes a complete script, such as the ones the event builders produce.
        /// </summary>
        void Execute(string javaScript);
    }
}
