/*
 * Carries the ticker and output file passed to the JavaScript handler, plus the callback through
 * which each outcome is reported. Private setters fix all three at construction.
 */
using BelreVo.Platform.ApplicationInterface.Scripting;

namespace BelreVo.Platform.Browser
{
    public class ScriptBuilderInfo
    {
        public string Ticker { get; private set; }

        public string OutputFile { get; private set; }

        public ScriptResultCallback ScriptCallback { get; private set; }

        public ScriptBuilderInfo(string ticker, string outputFile, ScriptResultCallback scriptCallback)
        {
            this.Ticker = ticker;
            this.OutputFile = outputFile;
            this.ScriptCallback = scriptCallback;
        }
    }
}
