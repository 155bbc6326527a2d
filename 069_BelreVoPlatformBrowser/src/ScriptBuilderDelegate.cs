/*
 * Asynchronous form of the four script actions: PDF, print, spreadsheet and document. Each takes a
 * ScriptBuilderInfo and returns a Task, and navigation state changes arrive as a flag.
 */
using System.Threading.Tasks;

namespace BelreVo.Platform.Browser
{
    public interface ScriptBuilderDelegate
    {
        void OnNavStateChanged(bool navStateChanged);
        Task ExecuteScriptPDFAction(ScriptBuilderInfo scriptInfo);
        Task ExecuteScriptPrintAction(ScriptBuilderInfo scriptInfo);
        Task ExecuteScriptSpreadSheetAction(ScriptBuilderInfo scriptInfo);
        Task ExecuteScriptDocumentAction(ScriptBuilderInfo scriptInfo);
    }
}
