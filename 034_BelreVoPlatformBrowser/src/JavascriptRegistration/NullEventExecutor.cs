/*
 * Event executor used when the JavaScript API is disabled: it logs when constructed and ignores
 * every event.
 */
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class NullEventExecutor : EventExecutor
   {
      public NullEventExecutor()
      {
         Log.Info("NullEventExecutor: JS API disabled");
      }

      public void Execute(string eventName)
      {
      }

      public void OnSymbolsChanged(ActiveSymbols symbols)
      {
      }

      public void OnPrint()
      {
      }
   }
}
