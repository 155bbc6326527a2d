/*
 * Delivers browser events to JavaScript callbacks that scripts registered under one namespace. It
 * looks each callback up in the shared registry when the event fires and runs the one the
 * registry's Get returns, asynchronously, with a single argument. Print falls back to the native
 * print delegate when no page callback exists.
 */
using System.Runtime.InteropServices;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class JSEventCallbackExecutor : EventExecutor
   {
      public JSEventCallbackExecutor(string namespaceName, JSEventCallbackRegistry jsEventCallbackRegistry, PrintDelegate printDelegate)
      {
         this.jsEventCallbackRegistry = jsEventCallbackRegistry;
         this.namespaceName = namespaceName;
         this.printDelegate = printDelegate;
      }

      public void Execute(string eventName)
      {
         ExecuteEvent(eventName, null);
      }

      public void OnSymbolsChanged(ActiveSymbols symbols)
      {
         ExecuteEvent(JSEventNames.OnSymbolsChanged, symbols.ToJavaScriptObject());
      }

      public void OnPrint()
      {
         var eventName = JSEventNames.OnPrint;
         // A page-registered print handler replaces native printing rather than running alongside
         // it.
         if (jsEventCallbackRegistry.Exists(eventName, namespaceName))
         {
            ExecuteEvent(eventName, null);
         }
         else
         {
            printDelegate.Print();
         }
      }

      private void ExecuteEvent(string eventName, object param)
      {
         try
         {
            var callback = jsEventCallbackRegistry.Get(eventName, namespaceName);
            if (callback != null)
            {
               // The parameter always travels as a one-element array, so events with no payload
               // still pass one null argument.
               object[] parameter = { param };
               callback.AsyncExecute(parameter);
            }
         }
         catch (COMException comE)
         {
            // Only COM failures are caught and logged; other exceptions reach the caller.
            Log.Error("Error executing event=" + eventName, comE);
         }
      }

      private JSEventCallbackRegistry jsEventCallbackRegistry;
      private PrintDelegate printDelegate;
      private string namespaceName;
   }
}
