namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// An options object to pass to the <see cref="IExcelController.InsertFromSpreadsheetToBase64(string, InsertWorksheetOptions)"/> method in order to specify option arguments.
    /// </summary>
    public class InsertWorksheetOptions
    {
        public string WorkbookName { get; set; } = null;
        public AddWorkbookOptions AddWorkbook { get; set; } = null;
        /// <summary>
        /// Both options left null mean the inserter falls back to its default workbook file name.
        /// </summary>
        public static InsertWorksheetOptions CreateDefault() => new InsertWorksheetOptions
        {
            WorkbookName = null,
            AddWorkbook = null
        };

        /// <summary>
        /// Only Name is read by WorksheetsFromBase64Inserter, where it becomes the temporary file
        /// name.
        /// </summary>
        public class AddWorkbookOptions
        {
            public bool? Enabled { get; set; }
            public string Name { get; set; }
        }
    }
}
