using System.Text;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Constructs javascript string to execute the OnSymbolsChanged event on the widget.
    /// </summary>
    public class JSOnSymbolsChangedBuilder : JSBasicEventBuilder
    {
        private string param;

        /// <summary>
        /// The symbols are serialized once, at construction, so later changes to the ActiveSymbols
        /// object do not reach this script.
        /// </summary>
        public JSOnSymbolsChangedBuilder(ActiveSymbols symbols) : base(JSEventNames.OnSymbolsChanged)
        {
            param = symbols.ToJson();
        }

        /// <summary>
        /// Overridden to append the param, in single quotes, to the input string.
        /// </summary>
        /// <param name="javaScript"></param>
        protected override void AppendParam(System.Text.StringBuilder javaScript)
        {
            // The JSON goes into a single-quoted script string literal, so the page receives text
            // and not an object.
            javaScript.Append("'");
            javaScript.Append(param.Replace("\\", "\\\\").Replace("'", "\\'"));
            javaScript.Append("'");
        }
    }
}
