using System.Text;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Constructs javascript string to execute the OnSymbolsChanged event on the widget for event with refresh commands.
    ///
    /// The returned string consists of the refresh command prefix, the symbols as JSON and the refresh command suffix.
    /// </summary>
    public class JSOnSymbolsChangedRefreshCmdBuilder : JSEventBuilder
    {
        /// <summary>
        /// Inherits from JSEventBuilder directly rather than from JSBasicEventBuilder, so the
        /// script contains only prefix, JSON and suffix, with no event lookup.
        /// </summary>
        private string refreshCmdPrefix;
        private string refreshCmdSuffix;
        private string param;

        public JSOnSymbolsChangedRefreshCmdBuilder(string refreshCmdPrefix, string refreshCmdSuffix, ActiveSymbols symbols)
        {
            this.refreshCmdPrefix = refreshCmdPrefix;
            this.refreshCmdSuffix = refreshCmdSuffix;
            // Serialized once, at construction.
            param = symbols.ToJson();
        }

        protected override void AppendPrefix(StringBuilder javaScript)
        {
            javaScript.Append(refreshCmdPrefix);
        }

        protected override void AppendParam(StringBuilder javaScript)
        {
            // Unlike JSOnSymbolsChangedBuilder, no quotes are added, so the JSON is spliced into
            // the script as a literal. For example, prefix "refresh(" and suffix ");" give
            // refresh({...});.
            javaScript.Append(param);
        }

        protected override void AppendSuffix(StringBuilder javaScript)
        {
            javaScript.Append(refreshCmdSuffix);
        }
    }
}
