/*
 * Decides whether to cancel a close by consulting a JavaScript onClosing handler. Subclasses
 * supply how the handler is found and run, while CancelClose keeps the shared fallbacks. A missing
 * handler and any failure both answer false.
 */
using System;
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;
using Belrevo.Platform.Browser;


namespace BelreVo.Platform.Browser
{
    public class NullOnClosingEventHandler : OnClosingEventHandler
    {
        public bool CancelClose()
        {
            return false;
        }
    }

    public static class AsyncOnClosingEventHandlerFactory
    {
        /// <summary>
        /// Returns the asynchronous return-value implementation whatever registry is passed.
        /// </summary>
        public static OnClosingEventHandler Create(JSEventCallbackRegistry jsEventRegistry)
        {
            return new AsyncReturnValueOnClosingEventHandler(jsEventRegistry);
        }
    }

    public abstract class OnClosingEventHandlerImpl : OnClosingEventHandler
    {
        protected abstract IJavaScriptFunction GetOnClosingFunction();
        protected abstract bool ExecuteOnClosing(IJavaScriptFunction jsOnClosingFunction);

        public bool CancelClose()
        {
            var jsOnClosingFunction = GetOnClosingFunction();
            if (jsOnClosingFunction == null)
            {
                return false;
            }

            try
            {
                return ExecuteOnClosing(jsOnClosingFunction);
            }
            catch (Exception e)
            {
                // Errors are logged and treated as no cancellation, so a script that throws still
                // lets the close go ahead.
                Log.Error("Error executing the onClosing javascript handler", e);
                return false;
            }
        }
    }
}
