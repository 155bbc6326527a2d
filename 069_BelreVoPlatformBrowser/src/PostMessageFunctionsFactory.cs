/*
 * Builds the postMessage function notary; without an application it returns a NullFunctionNotary
 * instead of a PostMessage whose delegate would hold null.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public static class PostMessageFunctionsFactory
    {
        public static FunctionNotary Create(BrowserApplicationInterface app)
        {
            if (app == null)
            {
                return new NullFunctionNotary();
            }
            return new PostMessage(new PostMessageDelegateImpl(app));
        }
    }
}
