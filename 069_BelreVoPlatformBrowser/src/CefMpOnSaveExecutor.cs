/*
 * Runs a JavaScript onSave callback with a return-value callback, logs any error that callback
 * reports, and waits on it before returning; the factory always hands out this executor.
 */
using BelreVo.Interop.Browser;
using BelreVo.Utilities.Atlas;
using Belrevo.Platform.Browser;

namespace BelreVo.Platform.Browser
{
    public class CefMpOnSaveExecutor : OnSaveEventExecutor
    {
        public void ExecuteCallback(IJavaScriptFunction callback)
        {
            var returnValueCallback = new ReturnValueCallback();
            returnValueCallback.OnErrorEvent += msg => Log.Error("Error executing the onSave event handler. msg="+msg);
            // No arguments are passed; errors reported through OnErrorEvent are logged, not
            // thrown.
            callback.AsyncExecuteWithReturnValue(null,returnValueCallback);
            // ExecuteCallback does not return until Wait does, so the caller experiences the
            // asynchronous call as a blocking one.
            returnValueCallback.Wait();
        }
    }
    public class OnSaveEventExecutorFactory
    {
        public static OnSaveEventExecutor Create()
        {
            return new CefMpOnSaveExecutor();
        }
    }
}
