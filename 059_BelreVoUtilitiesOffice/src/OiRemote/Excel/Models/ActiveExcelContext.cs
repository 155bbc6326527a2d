/*
 * Holds a mutable snapshot of the current Excel state: workbook name and identifier, active sheet,
 * selection, and busy and edit-mode flags.
 */
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ActiveExcelContext
    {
        public string WorkbookName { get; set; }

        public string OpenExcelId { get; set; }

        public Sheet ActiveSheet { get; set; }

        public IWorkbookObject Selection { get; set; }

        public bool IsBusy { get; set; }

        public bool IsInEditMode { get; set; }
    }
}
