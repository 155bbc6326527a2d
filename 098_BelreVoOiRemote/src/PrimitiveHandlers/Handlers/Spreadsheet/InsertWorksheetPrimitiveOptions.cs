/*
 * Holds the options for inserting a worksheet: a target workbook name, plus nested settings for
 * adding a workbook.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class InsertWorksheetPrimitiveOptions
    {
        public string WorkbookName { get; set; }

        public AddWorkbookOptions AddWorkbook { get; set; }

        public class AddWorkbookOptions
        {
            public bool? Enabled { get; set; }

            public string Name { get; set; }
        }
    }
}
