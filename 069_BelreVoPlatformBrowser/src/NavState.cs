/*
 * Immutable snapshot of browser navigation flags, which NavStatePropertyNotaryImpl publishes as
 * properties and passes to JavaScript handlers.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class NavState
    {
        /// <summary>
        /// The all-false default is used during registration only for its property names.
        /// </summary>
        public NavState()
        {
            CanGoBack = false;
            CanGoForward = false;
            IsDoneLoading = false;
        }

        public NavState(bool canGoBack, bool canGoForward, bool isDoneLoading)
        {
            CanGoBack = canGoBack;
            CanGoForward = canGoForward;
            IsDoneLoading = isDoneLoading;
        }

        public bool CanGoBack { get; private set; }
        public bool CanGoForward { get; private set; }
        public bool IsDoneLoading { get; private set; }

        /// <summary>
        /// JavaScriptObjectBuilder performs the conversion for handler arguments.
        /// </summary>
        public object ToJavaScriptObject()
        {
            return JavaScriptObjectBuilder.FromObject(this);
        }
    }
}
