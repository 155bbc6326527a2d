/*
 * Raises browser events by building a JavaScript snippet for each one and running it through the
 * injected JSExecutor. The builder for each event comes from a virtual method, so subclasses can
 * substitute their own. Symbol-change builders come from a factory that reads the executor
 * options.
 */
using BelreVo.Interop.Browser;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class JSEventExecutor : EventExecutor
   {
      public JSEventExecutor(JSExecutor jsExecutor, EventExecutorOptions options, EventExecutor jsEventCallbackExecutor)
      {
         this.jsExecutor = jsExecutor;
         this.options = options;
         this.jsEventCallbackExecutor = jsEventCallbackExecutor;
      }

      public void Execute(string eventName)
      {
         // Generic events go to the wrapped executor first, so registered callbacks are dispatched
         // before the window-function snippet runs. Symbol and print events skip the wrapped
         // executor.
         jsEventCallbackExecutor.Execute(eventName);
         var builder = GetJSBasicEventBuilder(eventName);
         ExecuteEvent(builder);
      }

      public void OnSymbolsChanged(ActiveSymbols symbols)
      {
         var builder = GetOnSymbolsChangedBuilder(symbols);
         ExecuteEvent(builder);
      }

      public void OnPrint()
      {
         var builder = GetOnPrintBuilder();
         ExecuteEvent(builder);
      }

      protected virtual JSEventBuilder GetJSBasicEventBuilder(string eventName)
      {
         return new JSBasicEventBuilder(eventName);
      }

      protected virtual JSEventBuilder GetOnSymbolsChangedBuilder(ActiveSymbols symbols)
      {
         return JSOnSymbolsChangedBuilderFactory.Create(options, symbols);
      }

      protected virtual JSEventBuilder GetOnPrintBuilder()
      {
         return new JSOnPrintBuilder();
      }

      private void ExecuteEvent(JSEventBuilder jsBuilder)
      {
         // The variable holds the whole generated script, not just a name; for onLoad it is
         // if(window.onLoad){onLoad();}.
         var eventName = jsBuilder.GetJavaScript();
         jsExecutor.Execute(eventName);
      }

      private JSExecutor jsExecutor;
      private EventExecutorOptions options;
      private EventExecutor jsEventCallbackExecutor;
   }
}
