/*
 * Builds the production ScriptBuilderDelegate, which waits up to five minutes for page loading to
 * finish before passing actions to a handler that calls JavaScript event functions.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class ScriptBuilderDelegateFactory
    {
        public static ScriptBuilderDelegate Create(JSEventCallbackRegistry jsEventCallbackRegistry)
        {
            TimeSpan timeout = TimeSpan.FromMinutes(5);
            ScriptBuilderHandlerImpl scriptBuilderHandler = new ScriptBuilderHandlerImpl(jsEventCallbackRegistry);

            return new ScriptBuilderDelegateImpl(timeout, scriptBuilderHandler);
        }
    }
}
