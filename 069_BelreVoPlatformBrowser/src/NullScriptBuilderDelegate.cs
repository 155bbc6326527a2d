/*
 * A ScriptBuilderDelegate that does nothing: navigation changes are ignored, and each script
 * action returns null instead of a Task, so no script runs and the info's ScriptCallback is never
 * called.
 */
using System.Threading.Tasks;

namespace BelreVo.Platform.Browser
{
    public class NullScriptBuilderDelegate : ScriptBuilderDelegate
    {
        public void OnNavStateChanged(bool navStateChanged)
        {
        }

        public Task ExecuteScriptPDFAction(ScriptBuilderInfo scriptInfo)
        {
            return null;
        }

        public Task ExecuteScriptPrintAction(ScriptBuilderInfo scriptInfo)
        {
            return null;
        }

        public Task ExecuteScriptSpreadSheetAction(ScriptBuilderInfo scriptInfo)
        {
            return null;
        }

        public Task ExecuteScriptDocumentAction(ScriptBuilderInfo scriptInfo)
        {
            return null;
        }
    }
}
