using System;
using Excel = Microsoft.Office.Interop.Excel;
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    partial class CydaDexNameHandler
    {
        private readonly Constants.RefreshScope _scope;
        private readonly LeoExcelApp _excel;

        /// <summary>
        /// _excel is declared in the other part of this partial class.
        /// </summary>
        public CydaDexNameHandler(LeoExcelApp excel, Constants.RefreshScope scope)
        {
            this._excel = excel;
            this._scope = scope;
        }

        public void UpdateNames(ProcessedCydaDex table)
        {
            var formulaCell = table?.Formula?.FormulaCell;
            var tableBody = table?.DataOutputInfo?.TableBody;
            var cydaDexName = CydaDexNameInterpreter.GetCydaDexNameRange(formulaCell, tableBody);
            // Missing formula cell or output blocks end up here as null, so nothing is added or
            // deleted.
            if(cydaDexName == null)
            {
                // Getting the CYDADEX Name range failed, so there's nothing to update.
                return;
            }
            // Only a selection refresh clears overlapping marks per table; workbook and worksheet
            // refreshes clear all marks up front through DeleteCydaDexNamesFromWorksheets.
            if(_scope == Constants.RefreshScope.Selection)
            {
                // Force user to have a clean area when refreshing a selection.
                try
                {
                    DeleteIntersectingCydaDexNames(cydaDexName);
                }
                catch (Exception e)
                {
                    Log.Error($"Encountered error while deleting _cydadex Names intersecting with =CYDADEX at {formulaCell.get_Address()}.", e);
                }
            }
            // Checked after the overlap delete, so a selection refresh of a table with a set ID
            // can remove its mark without adding a new one.
            if (table.HasSet)
            {
                // Once a table has a set ID, Name exists for the table.
                return;
            }
            try
            {
                AddCydaDexName(cydaDexName);
            }
            catch(Exception e)
            {
                Log.Error($"Failed to add an _cydadex Name for formula in {table?.Formula?.FormulaCell?.get_Address()}.", e);
            }
        }

        /// <summary>
        /// Deletes CYDADEX Names from the non-cache worksheets in the refresh scope.
        /// </summary>
        public void DeleteCydaDexNamesFromWorksheets()
        {
            try
            {
                Excel.Sheets sheets = null;
                // Selection scope is left out on purpose; it is handled table by table in
                // UpdateNames.
                switch (_scope)
                {
                    case Constants.RefreshScope.Workbook:
                        sheets = _excel.SheetsInActiveWorkbook;
                        break;
                    case Constants.RefreshScope.Worksheet:
                        sheets = _excel.UserSelectedSheets;
                        break;
                    default:
                        Log.Debug($"Unexpected scope found when deleting _cydadex Names from worksheets: {_scope}.");
                        return;
                }
                // Cache worksheets are skipped, so their Names are never removed here.
                var worksheets = LeoExcelApp.GetNonCacheWorksheets(sheets);
                foreach (Excel._Worksheet worksheet in worksheets)
                {
                    DeleteCydaDexNamesFromWorksheet(worksheet);
                }
            }
            catch (Exception e)
            {
                Log.Error("Failed to delete _cydadex Names from worksheets.", e);
            }
        }

        private void DeleteCydaDexNamesFromWorksheet(Excel._Worksheet sheet)
        {
            // Names are walked from the end, so a deletion does not shift those still to check.
            Excel.Names names = sheet.Names;
            for (int i = names.Count; i >= 1; i--)
            {
                Excel.Name possibleCydaDexName = names.Item(i);
                if (CydaDexNameInterpreter.IsCydaDexName(possibleCydaDexName))
                    possibleCydaDexName.Delete();
            }
        }

        /// <summary>
        /// Looks at every CYDADEX Name and deletes if it intersects with the new Name's Range.
        /// </summary>
        /// <param name="newNameRange">A Range for the to-be-added CYDADEX Name.</param>
        private void DeleteIntersectingCydaDexNames(Excel.Range newNameRange)
        {
            if (newNameRange == null) return;
            Excel.Worksheet worksheet = newNameRange.Worksheet;
            // Walked from the end, as in DeleteCydaDexNamesFromWorksheet.
            Excel.Names names = worksheet.Names;
            for (int i = names.Count; i >= 1; i--)
            {
                Excel.Name name = names.Item(i);
                // Per-Name try lets one unreadable Name fail without stopping the rest of the
                // scan.
                try
                {
                    if(!CydaDexNameInterpreter.IsCydaDexName(name))
                    {
                        continue;
                    }
                    var ranges = CydaDexNameInterpreter.GetRangesFromWorksheetName(name, worksheet);
                    foreach (var nameRange in ranges)
                    {
                        if (_excel.Intersect(newNameRange, nameRange) != null)
                        {
                            name.Delete();
                            // Break stops checking more ranges of a Name that has just been
                            // deleted.
                            break;
                        }
                    }
                }
                catch(Exception e)
                {
                    Log.Error($"Failed to delete _cydadex Name {name?.Name}.", e);
                }
            }
        }

        private void AddCydaDexName(Excel.Range newNameRange)
        {
            Excel.Worksheet sheet = newNameRange.Worksheet;
            string name = CydaDexNameInterpreter.GenerateCydaDexNameName();
            Excel.Name newName = sheet.Names.Add(name, newNameRange);
            // Hidden so the mark does not show in Excel's Name Manager lists for the user.
            newName.Visible = false;
        }
    }
}
