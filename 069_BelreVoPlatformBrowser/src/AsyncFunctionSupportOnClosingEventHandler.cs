/*
 * Asks the script onClosing handler from the async-controller events whether closing should go
 * ahead. It passes that handler an object with continueClose and cancelClose callbacks. The
 * calling thread blocks until script calls one of them, and the flag set by that call is returned,
 * with true meaning cancel.
 */
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using System.Threading;

namespace BelreVo.Platform.Browser
{
    public class AsyncFunctionSupportOnClosingEventHandler : OnClosingEventHandlerImpl
    {
        private JSEventCallbackRegistry jsEventRegistry;

        public AsyncFunctionSupportOnClosingEventHandler(JSEventCallbackRegistry jsEventRegistry)
        {
            this.jsEventRegistry = jsEventRegistry;
        }

        protected override IJavaScriptFunction GetOnClosingFunction()
        {
            return this.jsEventRegistry.Get(JSEventNames.OnClosing, JSNamespace.AsyncControllerEvents);
        }

        protected override bool ExecuteOnClosing(IJavaScriptFunction jsOnClosingFunction)
        {
            FunctionSupport function = new FunctionSupport();

            ManualResetEvent responseHandlerEvent = new ManualResetEvent(false);
            // Captured by both callbacks, which write it before signalling the event.
            bool cancelClose = false;

            function["continueClose"] = (args) =>
            {
                cancelClose = false;
                responseHandlerEvent.Set();
                return null;
            };

            function["cancelClose"] = (args) =>
            {
                cancelClose = true;
                responseHandlerEvent.Set();
                return null;
            };

            jsOnClosingFunction.Execute(new object[] { function });
            // Waits with no timeout, so this call returns only after script has invoked one of the
            // two callbacks.
            responseHandlerEvent.WaitOne();

            return cancelClose;
        }
    }
}
