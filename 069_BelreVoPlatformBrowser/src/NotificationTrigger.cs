/*
 * Handles the "triggerNotification" promise function: it checks for exactly one string argument
 * and enqueues it as a local message on a newly created BelreVoAppInternal object.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Interop.BelreVoApp;

namespace BelreVo.Platform.Browser
{
    public class NotificationTrigger: FunctionNotary
    {
        public void TriggerNotification(Array arguments, ref object result)
        {
            // The result is left untouched on every path.
            if (arguments.Length != 1)
            {
                throw new Exception("Expected one argument, received " + arguments.Length + ".");
            }

            var message = arguments.GetValue(0) as string;
            if (message == null)
            {
                throw new Exception("Expected argument to be passed as a string.");
            }
            
            try
            {
                // A new BelreVoAppInternalClass is created on each call. If it does not support
                // IBelreVoAppInternal3, the as-cast yields null and the call fails with its own
                // message.
                IBelreVoAppInternal3 belreVoApp = new BelreVoAppInternalClass() as IBelreVoAppInternal3;
                if (belreVoApp == null)
                {
                    throw new Exception("Could not create the BelreVoAppInternal object");
                }
                belreVoApp.EnqueueLocalMessage(message);
            }
            catch (ArgumentException)
            {
                // Only ArgumentException is remapped to this message; other exceptions, including
                // the one above, pass through unchanged.
                throw new Exception("Json could not be parsed or arguments contained within json are invalid.");
            }
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            registry.RegisterAsyncFunction("triggerNotification", JSNamespace.PromisesWorkstation, TriggerNotification);
        }
    }
}
