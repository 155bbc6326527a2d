/*
 * Synchronous entry points for four script actions: PDF, print, spreadsheet and document. Each
 * takes a ScriptBuilderInfo.
 */
namespace BelreVo.Platform.Browser
{
    public interface ScriptBuilderHandler
    {
        void ExecuteScriptPDFAction(ScriptBuilderInfo scriptInfo);
        void ExecuteScriptPrintAction(ScriptBuilderInfo scriptInfo);
        void ExecuteScriptSpreadSheetAction(ScriptBuilderInfo scriptInfo);
        void ExecuteScriptDocumentAction(ScriptBuilderInfo scriptInfo);
    }
}
