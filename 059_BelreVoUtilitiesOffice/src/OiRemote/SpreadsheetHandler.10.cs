using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.Utilities.Office.OiRemote
{
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
    }
}
