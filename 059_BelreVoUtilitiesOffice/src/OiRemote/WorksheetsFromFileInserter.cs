using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Inserts the worksheets of a workbook file into Excel: into a new workbook made from the file when the options
    /// ask for one, else after the last sheet of the named (or active) workbook.
    /// </summary>
    public class WorksheetsFromFileInserter : IWorksheetsFromFileInserter
    {
        private readonly Application _excelInteropApp;
        private readonly IExcelApplicationWrapper _excelApp;

        public WorksheetsFromFileInserter(Application excelInteropApp, IExcelApplicationWrapper excelApp)
        {
            _excelInteropApp = excelInteropApp ?? throw new ArgumentNullException(nameof(excelInteropApp));
            _excelApp = excelApp ?? throw new ArgumentNullException(nameof(excelApp));
        }

        /// <inheritdoc />
        /// <returns>The names of the inserted sheets.</returns>
        public IEnumerable<string> InsertFromFileName(string sourceFileName, InsertWorksheetOptions options = null)
        {
            if (options?.AddWorkbook?.Enabled == true)
            {
                var added = _excelApp.SafelyAddWorkbook(_excelApp.ActiveWorkbook, sourceFileName);
                return added.Worksheets.Cast<Worksheet>().Select(sheet => sheet.Name).ToList();
            }

            var target = WorkbookHelper.GetTargetWorkbook(_excelInteropApp, options?.WorkbookName);
            var source = _excelInteropApp.Workbooks.Open(sourceFileName);
            try
            {
                var inserted = new List<string>();
                foreach (Worksheet sheet in source.Worksheets.Cast<Worksheet>().ToList())
                {
                    sheet.Copy(Type.Missing, target.Sheets[target.Sheets.Count]);
                    inserted.Add(((Worksheet)target.Sheets[target.Sheets.Count]).Name);
                }

                return inserted;
            }
            finally
            {
                source.Close(false);
                target.Activate();
            }
        }
    }
}
