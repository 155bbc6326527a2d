/*
 * Kind of Office host: Word document, PowerPoint presentation or Excel spreadsheet.
 */
namespace BelreVo.OiRemote.HostContext.Enums
{
    public enum HostContextAppType
    {
        Document,
        Presentation,
        Spreadsheet
    }
}
