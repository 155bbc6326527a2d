using System.Linq;
using System.Text;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public abstract class JSEventBuilder
   {
      protected abstract void AppendPrefix(StringBuilder javaScript);
      protected abstract void AppendParam(StringBuilder javaScript);
      protected abstract void AppendSuffix(StringBuilder javaScript);

      /// <summary>
      /// Template method: prefix, parameter and suffix steps always run in that order into one
      /// builder.
      /// </summary>
      public virtual string GetJavaScript()
      {
         var javaScript = new StringBuilder();
         AppendPrefix(javaScript);
         AppendParam(javaScript);
         AppendSuffix(javaScript);
         return javaScript.ToString();
      }
   }

   public class JSBasicEventBuilder : JSEventBuilder
   {
      private string eventName;

      public JSBasicEventBuilder(string eventName)
      {
         this.eventName = eventName;
      }

      /// <summary>
      /// For eventName onLoad the full result is if(window.onLoad){onLoad();}. The guard skips the
      /// call when the page has not defined the function. The name is inserted as is, so it must be
      /// a valid script identifier.
      /// </summary>
      protected override void AppendPrefix(StringBuilder javaScript)
      {
         javaScript.Append("if(window.");
         javaScript.Append(eventName);
         javaScript.Append("){");
         javaScript.Append(eventName);
         javaScript.Append("(");
      }

      /// <summary>
      /// Left empty, so basic events call the function with no arguments.
      /// </summary>
      protected override void AppendParam(StringBuilder javaScript)
      {
      }

      protected override void AppendSuffix(StringBuilder javaScript)
      {
         javaScript.Append(");}");
      }
   }
}
