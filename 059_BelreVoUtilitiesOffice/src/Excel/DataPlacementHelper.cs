/*
 * Places a set of output formulas, each carrying a row and column offset, into an Excel worksheet
 * next to a start cell. InsertWithPrompt finds the start cell and asks IsTargetSiteValid to build
 * the range the offsets cover and classify it as INSERT, OVERWRITE or ERROR by counting non-empty
 * cells. INSERT writes at once. OVERWRITE and ERROR either open DataPlacementHelperWindow or, with
 * alerts off, write or throw. OverwriteOrInsertData rewrites formula references relative to the
 * range's top-left cell, optionally wraps the write in an undo entry and manual calculation, and
 * can then post a refresh event and reapply number formats, including to spilled ranges.
 */
using System;
using System.Linq;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel.Exceptions;
using CoiEvent = BelreVo.Interop.CoiEvent;
using CoiDirector = BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office.Excel;
using System.Windows.Interop;
using Microsoft.Office.Interop.Excel;
using System.Collections.Generic;



namespace BelreVo.Utilities.Office.Excel
{
    using Excel = Microsoft.Office.Interop.Excel;

    public static class DataPlacementHelper
    {
        /// <summary>
        /// Static, so one flag is shared by every caller in the process.
        /// </summary>
        public static bool IsDataPlacementInProgress { get; set; }

        /// <summary>
        /// This will insert data with prompt.  If nothing is in the way, it will insert without prompting
        /// </summary>
        /// <param name="results">Output Data</param>
        /// <param name="excelRef">Excel Application</param>
        /// <param name="director">CoiDirector</param>
        public static void InsertWithPrompt(OutputData results, ExcelApplication excelRef, CoiDirector.ICoiDirectorInternal director, System.IntPtr owner, bool useManualCalculation = false, UndoInfo undoInfo = null)
        {
            Excel.Range targetRange;
            // The start cell is the DestinationCell address when one is given, otherwise the
            // active cell; null here means that lookup threw and was logged.
            Excel.Range targetStartCell = GetTargetStartCell(excelRef, results);

            if (targetStartCell == null)
                throw new ExcelRangeInvalidException("Could not identify start cell.");

            // targetRange comes back null when the classification stops early with ERROR, so the
            // branches below must tolerate a null range.
            var dataPlacementAction = IsTargetSiteValid(excelRef, targetStartCell, results, out targetRange);

            // Selection happens before any write or prompt, so the affected region is already
            // highlighted when the window appears.
            if (targetRange != null && results.SelectRange)
            {
                excelRef.SelectRange(targetRange);
            }

            switch (dataPlacementAction)
            {
                // Nothing but possibly the start cell itself is occupied, so data is written
                // without asking.
                case DataPlacementActions.INSERT:
                    OverwriteOrInsertData(excelRef, results, director, targetRange, useManualCalculation, undoInfo);
                    break;
                // With alerts on, the window receives the same arguments OverwriteOrInsertData
                // takes. With alerts off, existing contents are overwritten silently.
                case DataPlacementActions.OVERWRITE:
                    if (results.DisplayAlerts)
                        ShowDataPlacementHelperWindow(excelRef, director, results, targetRange, dataPlacementAction, useManualCalculation, undoInfo, owner);
                    else
                        OverwriteOrInsertData(excelRef, results, director, targetRange, useManualCalculation, undoInfo);
                    break;
                // With alerts on, the window is shown even though targetRange may be null. With
                // alerts off, the error surfaces as an exception to the caller.
                case DataPlacementActions.ERROR:
                    if (results.DisplayAlerts)
                        ShowDataPlacementHelperWindow(excelRef, director, results, targetRange, dataPlacementAction, useManualCalculation, undoInfo, owner);
                    else
                    {
                        Log.Error("DataPlacementHelper: Operation encountered an error");
                        throw new System.InvalidOperationException("DataPlacementHelper: Operation encountered an error");
                    }
                    // Reached only from the alerts branch, because the other branch throws.
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// Static, so this one selection slot is shared by all callers.
        /// </summary>
        public static Excel.Range OriginalSelection{ get; set; }

        private static void ShowDataPlacementHelperWindow(ExcelApplication excelRef, CoiDirector.ICoiDirectorInternal director, OutputData results, Excel.Range targetRange, DataPlacementActions dataPlacementAction, bool useManualCalculation, UndoInfo undoInfo, System.IntPtr owner)
        {
            // The window is given everything needed to carry out the placement itself once the
            // user decides.
            var window = new DataPlacementHelperWindow(excelRef, director, results, targetRange, dataPlacementAction, useManualCalculation, undoInfo);

            WindowInteropHelper windowInteropHelper = new WindowInteropHelper(window);
            // The native handle must exist before Owner can be set; the owner handle ties the WPF
            // window to the host window so it stays above it.
            windowInteropHelper.EnsureHandle();
            windowInteropHelper.Owner = owner;

            // Show is non-modal, so InsertWithPrompt returns before the user answers and the
            // write, if any, happens later from the window.
            window.Show();
        }

        private static Excel.Range GetTargetStartCell(ExcelApplication excelRef, OutputData results)
        {
            try
            {
                //if the data struct has a valid range, use that instead
                if (!string.IsNullOrEmpty(results.DestinationCell))
                {
                    return excelRef.GetRange(results.DestinationCell);
                }
                else
                {
                    return excelRef.ActiveCell;
                }
            }
            catch (Exception ex)
            {
                // Errors are swallowed here; InsertWithPrompt turns the null into an
                // ExcelRangeInvalidException.
                Log.Error("Error determining target start cell", ex);
                return null;
            }
        }


        //validate the excel cells that the data will be inserted into for overlap or being off the grid.
        public static DataPlacementActions IsTargetSiteValid(ExcelApplication excelRef, Excel.Range targetCell, OutputData outputData, out Excel.Range targetRange)
        {
            // Assigned first so every return path, including the early ERROR and the catch, leaves
            // the out value defined.
            targetRange = null;
            Excel.Range unionRange = null;

            try
            {
                Excel.Worksheet ws = targetCell.Worksheet;

                // The sheet's grid size is read from the sheet itself, so the bounds check follows
                // whatever row and column limits that workbook has.
                int maxWsCol = ws.Cells.EntireColumn.Count;
                int maxWsRow = ws.Cells.Cells.EntireRow.Count;
                int rowIndex = targetCell.Row;
                int colIndex = targetCell.Column;

                bool containsFirstCell = false;

                // Items are visited in column-then-row order, so Union receives cells in a stable
                // order regardless of how Output was filled.
                foreach (var outputData0 in outputData.Output.OrderBy(ob => ob.Col).ThenBy(ob => ob.Row))
                {
                    // Any item whose start index plus offset reaches or passes the grid count
                    // aborts the whole placement. For example, with 1048576 rows, a start row of
                    // 1048570 and a row offset of 6 gives 1048576, so the result is ERROR.
                    if (colIndex + outputData0.Col >= maxWsCol || rowIndex + outputData0.Row >= maxWsRow)
                    {
                        unionRange = null;
                        return DataPlacementActions.ERROR;
                    }
                    else
                    {
                        if (unionRange == null)
                        {
                            // Cells is 1-based and relative to targetCell, so offset (0,0) maps to
                            // targetCell itself and (2,1) maps two rows down and one column right.
                            unionRange = targetCell.Cells[outputData0.Row + 1, outputData0.Col + 1];
                        }
                        else
                        {
                            unionRange = excelRef.Union(unionRange, targetCell.Cells[outputData0.Row + 1, outputData0.Col + 1]);
                        }

                        // Records whether the output writes over the start cell; the INSERT test
                        // below depends on this.
                        if (outputData0.Col == 0 && outputData0.Row == 0)
                            containsFirstCell = true;
                    }
                }

                // The start cell is always added to the range, so an occupied start cell is always
                // counted by CountA. This returns null if no output cell was collected.
                targetRange = UnionTargetCellAndTargetRange(excelRef, targetCell, unionRange);

                // CountA counts non-empty cells across every area of the range.
                double numberOfValidCells = excelRef.WorksheetFunction.CountA(targetRange);
                if (numberOfValidCells > 0)
                {
                    // Example: the start cell holds a label and the outputs sit at (0,1) and
                    // (0,2), both empty. CountA gives 1, the label is non-empty and (0,0) is
                    // absent, so the data goes in without a prompt. If (0,0) were among the
                    // outputs, the result would be OVERWRITE.
                    if (numberOfValidCells == 1 && //means there are no additional populated cells in our range
                        !string.IsNullOrEmpty(targetCell.GetFirstCell().GetContentAsString()) && //means the target cell is populated
                        !containsFirstCell) //means the first cell in the data being output doesn't overlap the target
                    {
                        return DataPlacementActions.INSERT;
                    }
                    else
                    {
                        return DataPlacementActions.OVERWRITE;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return DataPlacementActions.ERROR;
            }
            // Reached when CountA finds no populated cell at all, meaning nothing is in the way.
            return DataPlacementActions.INSERT;
        }

        /// <summary>
        /// Expects a non-empty list, since element 0 is read unconditionally. It is only called for
        /// ranges with more than one area.
        /// </summary>
        private static Microsoft.Office.Interop.Excel.Range GetSortedRange(Microsoft.Office.Interop.Excel.Worksheet worksheet, List<Microsoft.Office.Interop.Excel.Range> rangeList)
        {
            //sort the range list to allow union of range
            List<Microsoft.Office.Interop.Excel.Range> sortedRangeList = rangeList.OrderBy(GetRangeStart).ToList();

            // Areas are unioned in the order given by GetRangeStart, that is column letters first,
            // then row number.
            Microsoft.Office.Interop.Excel.Range unionRange = sortedRangeList[0];
            for (var index = 1; index < sortedRangeList.Count; index++)
            {
                unionRange = worksheet.Application.Union(unionRange, sortedRangeList[index]);
            }
            return unionRange;
        }

        private static Microsoft.Office.Interop.Excel.Range UnionTargetCellAndTargetRange(ExcelApplication excelApplication, Microsoft.Office.Interop.Excel.Range targetCell, Microsoft.Office.Interop.Excel.Range outputRange)
        {
            // A null output range occurs when Output produced no cells; IsTargetSiteValid then
            // receives null.
            if (targetCell == null || outputRange == null || excelApplication == null)
            {
                return null;
            }

            Microsoft.Office.Interop.Excel.Range targetRange = excelApplication.Union(targetCell, outputRange);

            // A multi-area result is rebuilt from its areas' addresses in sorted order, so the
            // order of the areas is predictable for code that indexes into the range.
            if (targetRange.Areas.Count > 1)
            {
                List<Microsoft.Office.Interop.Excel.Range> rangeList = new List<Microsoft.Office.Interop.Excel.Range>();
                foreach (Microsoft.Office.Interop.Excel.Range area in targetRange.Areas)
                {
                    rangeList.Add(area.Worksheet.Range[area.get_Address(), Type.Missing]);
                }
                targetRange = GetSortedRange(targetRange.Worksheet, rangeList);
            }

            return targetRange;
        }

        private static (string, int) GetRangeStart(Excel.Range range)
        {
            // The "$" signs are removed so the letters and digits can be split. The ordering key
            // then compares column letters as strings padded to equal length, so "B" sorts before "AA".
            var address = ((string)range.Cells[1, 1].Address).Replace("$", "");
            // Example: "$AB$12" becomes "AB12", giving column "0AB" and row 12, so the key is
            // ("0AB", 12).
            var column = new string(address.TakeWhile(c => char.IsLetter(c)).ToArray()).PadLeft(3, '0');
            var numberString = new string(address.SkipWhile(c => char.IsLetter(c)).ToArray());

            // Tuple comparison orders by the padded column string first and the row second. The
            // digits after the letters must parse as an int or this throws.
            return (column, int.Parse(numberString));
        }


        public static void OverwriteOrInsertData(ExcelApplication excelRef, OutputData outputData, CoiDirector.ICoiDirectorInternal director, Excel.Range targetRange, bool useCalculationMode, UndoInfo undoInfo)
        {
            try
            {
                // The bounds start at the opposite extremes so the first area always replaces
                // them.
                int firstCellColumn = int.MaxValue;
                int firstCellRow = int.MaxValue;
                int lastCellColumn = int.MinValue;
                int lastCellRow = int.MinValue;

                foreach (Excel.Range area in targetRange.Areas)
                {
                    firstCellColumn = Math.Min(firstCellColumn, area.Column);
                    firstCellRow = Math.Min(firstCellRow, area.Row);

                    //We want the column and row of the lower right most cell of the final overwrite range
                    try
                    {
                        // Gives the bottom-right cell of this area; the overall maximum across
                        // areas forms the far corner of the bounding rectangle.
                        Excel.Range areaLowerRightMostCell = area.Cells[area.Rows.Count, area.Columns.Count];
                        lastCellColumn = Math.Max(lastCellColumn, areaLowerRightMostCell.Column);
                        lastCellRow = Math.Max(lastCellRow, areaLowerRightMostCell.Row);
                    }
                    catch (Exception exc)
                    {
                        BelreVo.Utilities.Atlas.Log.Error("Failed to get max column or max Row", exc);
                    }
                }
                // Only happens when targetRange has no areas, because any area lowers both
                // minimums.
                if (firstCellColumn == int.MaxValue || firstCellRow == int.MaxValue)
                    throw new ApplicationException("Unable to find the active cell to translate references");

                //wrap everything into a single cell so that we can use A1 notation.
                Excel.Range relativeTo = targetRange.Worksheet.Cells[firstCellRow, firstCellColumn];
                // Formulas are rewritten in place on the OutputFormula objects, so the translated
                // text is what OutputResults writes.
                foreach (OutputFormula ob in outputData.Output)
                {
                    ob.Formula = ReferenceTranslator.TranslateReferences(ob.Formula, relativeTo);
                }

                UndoConnector undoConnector = null;
                // An undo entry is created only when requested. Its range is the full bounding
                // rectangle, so with areas at A1 and C3 it covers A1:C3, including cells that are
                // not written.
                if (undoInfo != null && undoInfo.UseUndoConnector == true)
                {
                    Excel.Range affectedRange = GetAffectedRange(targetRange.Parent as Excel.Worksheet, firstCellRow, firstCellColumn, lastCellRow, lastCellColumn);
                    undoConnector = new UndoConnector(excelRef, undoInfo.UndoEntryText, affectedRange);
                }

                // A null resource is allowed in a C# using statement and is simply not disposed,
                // so the undo connector and manual calculation are both optional here.
                using (undoConnector)
                {
                    // Manual calculation is disposed right after the values are written, before
                    // the refresh below runs.
                    using (useCalculationMode == true ? new ExcelManualCalculationMode(excelRef) : null)
                    {

                        OutputResults(excelRef, outputData, targetRange);
                    }

                    if (outputData.Refresh)
                    {
                        // Pending messages are processed first, so Excel has handled the new cell
                        // contents before the refresh event is posted.
                        ThreadUtils.DoEvents();
                        TriggerRefresh(excelRef, director, targetRange);

                        // Formats are reapplied after the refresh, since a refresh can produce new
                        // array or spill results that need the format.
                        UpdateNumberFormats(excelRef, outputData, targetRange);
                    }

                }
            }
            catch (Exception exc)
            {
                // All failures are logged and swallowed; callers, including the window path, get
                // no exception.
                Log.Error(exc);
            }
        }

        private static Excel.Range GetAffectedRange(Microsoft.Office.Interop.Excel.Worksheet ws, int firstCellRow, int firstCellColumn, int lastCellRow, int lastCellColumn)
        {
            try
            {
                // The rectangle runs from the top-left to the bottom-right corner. A null return
                // still lets the undo connector be created, just with no range.
                return ws.Range[ws.Cells[firstCellRow, firstCellColumn], ws.Cells[lastCellRow, lastCellColumn]];
            }
            catch (Exception exc)
            {
                BelreVo.Utilities.Atlas.Log.Error("Failed to get the predicted affected range for undo", exc);

                return null;
            }
        }

        private static void OutputResults(ExcelApplication excelRef, OutputData outputData, Excel.Range targetRange)
        {
            //Turn off Screen updates until we are done setting values
            using (new ExcelDisableScreenUpdate(excelRef))
            {
                Excel.Range targetCell = null;
                foreach (var outputData0 in outputData.Output)
                {
                    // Uses the same 1-based row-plus-one, column-plus-one mapping as
                    // IsTargetSiteValid, here relative to targetRange.
                    targetCell = targetRange[outputData0.Row + 1, outputData0.Col + 1];

                    excelRef.SetCellContents(outputData0.Formula, targetCell);

                    // The number format is set alongside the value so it applies even when no
                    // refresh follows.
                    if (!string.IsNullOrEmpty(outputData0.NumberFormat))
                    { targetCell.NumberFormat = outputData0.NumberFormat; }
                }
            }

        }

        private static void TriggerRefresh(ExcelApplication excelRef, CoiDirector.ICoiDirectorInternal director, Excel.Range targetRange)
        {
            // A null range is a no-op, so no event is posted.
            if (targetRange == null)
            {
                return;
            }
            //range has to be selected for the coievent to work properly
            targetRange.Select();

            //this will trigger the harmonized refresh for the selection
            CoiDirector.ICoiEvent coiEvent = BelreVo.Utilities.Atlas.CoCreateInstanceInProc.Create<CoiDirector.ICoiEvent>(typeof(CoiEvent.CoiEventImplClass).GUID);
            coiEvent.ActionID = "HarmonizedRefresh.Selection"; //This is not localizable
            director.PostCoiEvent(coiEvent);
        }
        private static void UpdateNumberFormats(ExcelApplication excelRef, OutputData outputData, Excel.Range targetRange)
        {
            //Turn off Screen updates until we are done setting values
            using (new ExcelDisableScreenUpdate(excelRef))
            {

                foreach (var outputData0 in outputData.Output)
                {
                    if (!string.IsNullOrEmpty(outputData0.NumberFormat))
                    {
                        try
                        {
                            // Offset takes zero-based offsets, so Row and Col are used as-is here,
                            // unlike the +1 indexer in OutputResults.
                            var range = excelRef.Array(targetRange.Offset[outputData0.Row, outputData0.Col]);
                            var firstCell = targetRange.GetFirstCell().Offset[outputData0.Row, outputData0.Col];
                            // If Array yields a range it gets the format; otherwise, when the cell
                            // spills entirely, the format goes on the spilled-to range.
                            if (range != null)
                            {

                                range.NumberFormat = outputData0.NumberFormat;
                            }
                            else if (excelRef.GetRangeSpillType(firstCell) == ExcelApplication.SpillType.AllSpill)
                            {
                                var spillingRange = excelRef.GetSpillingToRange(firstCell);
                                if (spillingRange != null)
                                {
                                    spillingRange.NumberFormat = outputData0.NumberFormat;
                                }

                            }
                        }
                        catch (Exception exception)
                        {
                            // A failure on one item is only a warning, so the remaining items
                            // still get their formats.
                            BelreVo.Utilities.Atlas.Log.Warn("UpdateNumberFormats: Failed to update number format", exception);
                        }
                    }
                }

            }
        }
    }
}
