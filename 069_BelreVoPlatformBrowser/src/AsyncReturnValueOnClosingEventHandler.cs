/*
 * Asks the script onClosing handler from the promises-controller events whether to cancel closing.
 * The answer comes from the handler's asynchronous return value, and the method waits on the
 * callback object before returning it.
 */
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;
using System;

namespace Belrevo.Platform.Browser
{
    public class AsyncReturnValueOnClosingEventHandler : OnClosingEventHandlerImpl
    {
        private readonly JSEventCallbackRegistry jsEventRegistry;

        public AsyncReturnValueOnClosingEventHandler(JSEventCallbackRegistry jsEventRegistry)
        {
            this.jsEventRegistry = jsEventRegistry;
        }

        protected override IJavaScriptFunction GetOnClosingFunction()
        {
            return this.jsEventRegistry.Get(JSEventNames.OnClosing, JSNamespace.PromisesControllerEvents);
        }

        protected override bool ExecuteOnClosing(IJavaScriptFunction jsOnClosingFunction)
        {
            bool? cancelClose = null;

            var returnTask = new ReturnValueCallback();

            // A result that is not a bool leaves cancelClose null, which GetValueOrDefault turns
            // into false, so closing proceeds.
            returnTask.OnSuccessEvent += (argument) => cancelClose = argument as bool?;
            returnTask.OnErrorEvent += (msg) =>
            {
                Log.Error(String.Format("Error executing onClosing callback. error={0}", msg));
                // A script error is logged and also lets closing proceed.
                cancelClose = false;
            };

            try
            {
                jsOnClosingFunction.AsyncExecuteWithReturnValue(null, returnTask);
            }
            catch (Exception e)
            {
                Log.Error("AsyncExecuteWithReturnValue failed", e);
                // If the call cannot even be started, closing proceeds at once without waiting for
                // a result.
                return false;
            }

            returnTask.Wait();

            return cancelClose.GetValueOrDefault();
        }
    }
}
