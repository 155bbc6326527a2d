/*
 * Builds one JSPromiseRegistryImpl from the registration delegates at construction and hands that
 * same instance back on every GetJSPromiseRegistry call.
 */
using BelreVo.Interop.BrowserMp;
using BelreVo.Platform.ApplicationInterface;
using System;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class JSAPIRegistryFactory
   {
      public JSAPIRegistryFactory(Action<String, String> delegateRegisterFunction, Action<String, String, PropertyAccessType> delegateRegisterProperty, 
                                  Action<string, string> delegateRegisterEvent, Action<string, string> delegateRegisterPublicFunction, 
                                  Action<string, string> delegateRegisterPublicEvent, PropertyManager propertyManager)
      {
         // After this, each property registration also reaches the property manager's Register,
         // after the caller's delegate. Delegates are immutable, so += builds a new multicast
         // delegate and the caller's own delegate is unchanged. A null delegateRegisterProperty
         // leaves only Register.
         delegateRegisterProperty += propertyManager.Register;
         jsPromiseRegistry = new JSPromiseRegistryImpl(delegateRegisterFunction, delegateRegisterProperty,
                                                       delegateRegisterEvent, delegateRegisterPublicFunction, delegateRegisterPublicEvent);
      }

      public JSPromiseRegistry GetJSPromiseRegistry()
      {
         return jsPromiseRegistry;
      }

      private JSPromiseRegistry jsPromiseRegistry;
   }
}
