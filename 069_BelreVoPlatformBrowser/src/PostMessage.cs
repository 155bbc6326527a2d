/*
 * Exposes a "postMessage" function to page scripts; it checks for one string argument and hands
 * that string to a PostMessageDelegate.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;
using System;

namespace BelreVo.Platform.Browser
{
    public class PostMessage : FunctionNotary
    {
        private readonly PostMessageDelegate postMessageDelegate;

        public PostMessage(PostMessageDelegate postMessageDelegate)
        {
            this.postMessageDelegate = postMessageDelegate;
        }

        public void SendMessage(Array arguments, ref object result)
        {
            if (arguments.Length != 1)
            {
                throw new Exception("Expected one argument, received " + arguments.Length + ".");
            }

            // A non-string argument, including null, fails the as-cast and is rejected.
            var message = arguments.GetValue(0) as string;
            if (message == null)
            {
                throw new Exception("Expected argument to be passed as a string.");
            }

            try
            {
                postMessageDelegate.Send(message);
            }
            catch (ArgumentException)
            {
                // Only ArgumentException from the delegate is remapped to this message; other
                // exceptions propagate unchanged.
                throw new Exception("Json could not be parsed or arguments contained within json are invalid.");
            }
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            // The same handler is registered twice, once in the workstation namespace and once as
            // a public function. Both use the non-async registration call, unlike
            // triggerNotification.
            registry.RegisterFunction("postMessage", JSNamespace.PromisesWorkstation, SendMessage);
            registry.RegisterPublicFunction("postMessage", JSNamespace.PublicPromisesWorkstation, SendMessage);
        }
    }
}
