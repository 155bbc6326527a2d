/*
 * Runs a page's interceptClose JavaScript callback and blocks until it answers, turning the result
 * into a cancel-close flag. The factory always returns this implementation.
 */
namespace BelreVo.Platform.Dialogs.JavaScriptUtilities
{
    using BelreVo.Interop.Browser;
    using BelreVo.Platform.Browser;
    using BelreVo.Utilities.Atlas;

    public class CefMpInterceptCloseHandler : InterceptCloseHandler
    {
        public bool HandleInterceptClose(IJavaScriptFunction callback)
        {
            // Stays null unless the callback succeeds with a bool, so an error or a non-bool
            // result falls back to false and lets the close go ahead.
            bool? cancelClose = null;
            var returnValueCallback = new ReturnValueCallback();
            returnValueCallback.OnSuccessEvent += (object argument) => cancelClose = argument as bool?;
            returnValueCallback.OnErrorEvent += (string msg) => Log.Error("Error executing interceptClose callback. Error=" + msg);
            callback.AsyncExecuteWithReturnValue(null, returnValueCallback);
            // Blocks the calling thread until the asynchronous script call reports either success
            // or an error.
            returnValueCallback.Wait();

            return cancelClose ?? false;
        }

        public void CancelClose()
        {
            return;
        }
    }

    public class InterceptCloseHandlerFactory
    {
        public static InterceptCloseHandler Create()
        {
            return new CefMpInterceptCloseHandler();
        }
    }
}
