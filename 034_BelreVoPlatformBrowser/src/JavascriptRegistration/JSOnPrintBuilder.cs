/*
 * Builds the print event script from the basic event builder, appending an else branch that calls
 * window.print() right after the base suffix.
 */
using System.Text;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    public class JSOnPrintBuilder : JSBasicEventBuilder
    {
        /// <summary>
        /// Instantiates an JSOnPrintBuilder.
        /// </summary>
        public JSOnPrintBuilder() : base(JSEventNames.OnPrint)
        {

        }

        protected override void AppendSuffix(StringBuilder javaScript)
        {
            base.AppendSuffix(javaScript);
            javaScript.Append("else{window.print();}");
        }
    }
}
