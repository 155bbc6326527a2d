/*
 * Options for building an event executor, plus an abstract factory. The factory returns a
 * do-nothing executor when the JavaScript API is disabled and a callback executor otherwise.
 * Subclasses supply both concrete executors.
 */
namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class EventExecutorOptions
   {
      public bool DisableJavascriptApi { get; set; }
      public string RefreshCmdPrefix { get; set; }
      public string RefreshCmdSuffix { get; set; }
      public string NamespaceName { get; set; }
      public bool HasRefreshCommands()
      {
         // True only when both prefix and suffix are non-empty; either one null or empty gives
         // false.
         return !string.IsNullOrEmpty(RefreshCmdPrefix) && !string.IsNullOrEmpty(RefreshCmdSuffix);
      }
   }

   public abstract class EventExecutorFactory
   {
      public EventExecutor Create(EventExecutorOptions options)
      {
         if (options.DisableJavascriptApi)
         {
            return GetNullEventExecutor();
         }

         return GetJSEventCallbackExecutor(options);
      }

      protected abstract NullEventExecutor GetNullEventExecutor();

      protected abstract JSEventCallbackExecutor GetJSEventCallbackExecutor(EventExecutorOptions options);
   }
}
