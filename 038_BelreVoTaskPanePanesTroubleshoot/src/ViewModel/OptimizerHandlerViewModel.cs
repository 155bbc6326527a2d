/*
 * Finds non-array formula cells in the active Excel workbook that share formula text up to their
 * last opening parenthesis and sit next to each other, so they might be merged into one array
 * formula, and lists them in the sidebar as links. CombineCellsIntoArrays groups cells by
 * worksheet and formula prefix, unions each group, and keeps each contiguous area of at least two
 * cells; results and the processed workbook live in static fields. SelectArrayCandidatesInWrkSht
 * reads those fields when a link is clicked, so it needs a prior search on the same workbook.
 */
using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelreVo.Utilities.Atlas;
using _Excel = Microsoft.Office.Interop.Excel;
using BelreVo.Utilities.Office.Excel;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class OptimizerHandlerViewModel
    {
        /// <summary>
        /// Maps each grouping key, "Worksheet:UPPERCASED PREFIX ...", to the qualifying cells on
        /// that sheet; rebuilt on every search.
        /// </summary>
        private static Dictionary<string, List<_Excel.Range>> _formulaDict;
        /// <summary>
        /// Uses the same keys as _formulaDict but holds only contiguous areas of two or more cells;
        /// sidebar link tags are these keys.
        /// </summary>
        private static Dictionary<string, List<_Excel.Range>> _mapFormulaWithAdjacentRanges;
        /// <summary>
        /// Workbook the stored results came from, compared with the active workbook before any
        /// cells are selected.
        /// </summary>
        private static _Excel._Workbook _latestProcessedWrkBk;

        /// <summary>
        /// An area needs at least this many cells to count as a candidate; the batched union loop
        /// bound also uses it.
        /// </summary>
        private const int MinimumGroupSize = 2;  

        /// <summary>
        /// The topic named after actionId is closed after the try/catch, so it closes whether the
        /// action succeeds, is unknown or throws.
        /// </summary>
        public static void Run(string actionId)
        {
            TreeLogViewModel.Current.OpenTopic(actionId);
            try
            {
                if (actionId == "Search for formulas that can be combined into arrays")
                {
                    TPLogger.LogSidebarEvent("HelpTabOptimization.SearchArrayCandidates");
                    CombineCellsIntoArrays();

                }
               
                else
                {
                    TreeLogViewModel.Current.AddMessage("ERROR: Optimizer.Run encountered unknown action " + actionId);
                }

               
            }
            catch (Exception Ex)
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Optimizer.Run exception, " + actionId + " " + Ex.Message);
            }

            TreeLogViewModel.Current.CloseTopic();
        }

        private static void CombineCellsIntoArrays()
        {
            if( Globals.ExcelApplication.GetApp() == null || Globals.ExcelApplication.ActiveWorkbook == null )
            {
                TreeLogViewModel.Current.AddMessage("ERROR: could not acquire active workbook");
                return;
            }
           
            // Recorded before searching, so a later click can detect that the user switched
            // workbooks.
            _latestProcessedWrkBk = Globals.ExcelApplication.ActiveWorkbook;


            StatisticsFindViewModel viewModel = new StatisticsFindViewModel();
            _formulaDict = new Dictionary<string, List<_Excel.Range>>();

            bool hasCandidates = false;
            

            // Progress text in Excel's status bar; assigning false later hands the status bar back
            // to Excel.
            Globals.ExcelApplication.GetApp().StatusBar = "Searching for FDS formula cells...";
            _Excel.Range[] rangeList = viewModel.FindFdsFormulas();

            Globals.ExcelApplication.GetApp().StatusBar = "Identifying cells that can be combined into an array ...";
            // Null entries from FindFdsFormulas are skipped; each non-null entry may cover many
            // cells and is walked cell by cell.
            for ( int i = 0; i < rangeList.Count(); i++)
            {
                if( rangeList[i] == null )
                {
                    continue;
                }

                string wrkShtName = rangeList[i].Worksheet.Name;

                foreach (_Excel.Range cell in rangeList[i])
                {
                    // Cells already in an array formula are excluded, and a cell is used only when
                    // Formula comes back as a string.
                    if( !(bool)cell.HasArray )
                    {
                        string formula = cell.Formula as string;
                        if (formula != null)
                        {
                            int lastIndexOfBrace = formula.LastIndexOf('(');
                            int indexOfComma = formula.IndexOf(',');

                            // A cell qualifies only if it has a comma and its first comma lies
                            // before the last "(". For =FDS(A1,"P_PRICE(0)") the comma is at 7 and
                            // the last "(" at 16, so it qualifies with prefix =FDS(A1,"P_PRICE;
                            // =FDS(A1,B1) has its only "(" at 4, before the comma at 7, so it is
                            // skipped.
                            if (indexOfComma > 0 && indexOfComma <= lastIndexOfBrace)
                            {
                                // Need to group by function name as well as the first truncated parameter literal to determine which cells have the same 
                                // formula where only the caseID parameter is different. The truncated first parameter we need is the # in an FDS item like (#, ABC)
                                // Not using a regex because FDS formulae can get complex with concatenation and such and we do not want to identify false positives.

                                string functionNameAsKey = formula.Substring(0, lastIndexOfBrace);
                                // The sheet name keeps equal formulas on different sheets apart,
                                // and the prefix is uppercased. The example above on Sheet1 gives
                                // the key Sheet1:=FDS(A1,"P_PRICE ...
                                string functionNameValue = wrkShtName + ":" + functionNameAsKey.ToUpper() + " ...";
                                if (_formulaDict.ContainsKey(functionNameValue))
                                {
                                    // hasCandidates turns true once any key receives a second
                                    // cell, since a single cell cannot form a group.
                                    hasCandidates = true;
                                    _formulaDict[functionNameValue].Add(cell);
                                }
                                else
                                {
                                    List<_Excel.Range> listOfWorksheetNames = new List<_Excel.Range> { cell };
                                    _formulaDict.Add(functionNameValue, listOfWorksheetNames);
                                }
                            }
                        }
                    }
                }
            }
            if (!hasCandidates)
            {
                Globals.ExcelApplication.GetApp().StatusBar = false;
                TreeLogViewModel.Current.Message = "No cells could be found that can be combined into an array.";
                return;
            }
            hasCandidates = false;
            _mapFormulaWithAdjacentRanges = new Dictionary<string, List<_Excel.Range>>();
            Dictionary<string, List<string>> listToPresent = new Dictionary<string, List<string>>();
           
            foreach (string functionName in _formulaDict.Keys)
            {
                _Excel.Range rangesToCombine = null;
                List<_Excel.Range> value = _formulaDict[functionName];

                // Cells are unioned in batches of 30 slots: slot 0 carries the union built so far,
                // and slots 1 to 29 take the next 29 cells.
                _Excel.Range[] rangeArray = new _Excel.Range[30];
                rangeArray[0] = value.First();
                int index = 0;

                
                // The bound index + 28 < Count guarantees that 29 cells remain for CopyTo. With 57
                // cells, one pass copies cells 0 to 28 (cell 0 is also in slot 0, which the union
                // absorbs), index becomes 29, 57 < 57 fails, and the tail loop adds cells 29 to 56
                // one at a time. With 29 or fewer cells the batch loop never runs and the tail
                // starts from a null range.
                for (; index + 30 - MinimumGroupSize < value.Count; index += 29)
                {
                    value.CopyTo(index, rangeArray, 1, 29);

                    // This will combine ranges into a max array of 30 per union function call. We cannot combine arrays, we would have to write our own function
                    // to combine one array into a new one. It's too much work, because we can then do a union of 30 single cells
                    rangesToCombine = StatisticsFindViewModel.UnionMaxRangeArray(rangeArray);
                    rangeArray = new _Excel.Range[30];
                    rangeArray[0] = rangesToCombine;
                }
                for (int j = index; j < value.Count; j++)
                {
                    rangesToCombine = StatisticsFindViewModel.UnionRanges(rangesToCombine, value[j]);
                }
                // Prepare the cells that can be combined into an array in a manner that can be presented well in the sidebar. Dictionary will have the string key
                // formatted as "Worksheet Name:Function Name (cell range address 1, cell range address 2, ...)", while the dictionary value can be hidden.

                if (rangesToCombine != null)
                {
                    // Areas splits the union into its contiguous blocks, and one-cell blocks are
                    // dropped. If a key's cells form B2:B5 plus D7, only B2:B5 is kept.
                    foreach (_Excel.Range range in rangesToCombine.Areas)
                    {
                        if (range.Count >= MinimumGroupSize)
                        {
                            hasCandidates = true;
                            if (_mapFormulaWithAdjacentRanges.ContainsKey(functionName))
                            {
                                _mapFormulaWithAdjacentRanges[functionName].Add(range);
                            }
                            else
                            {
                                _mapFormulaWithAdjacentRanges.Add(functionName, new List<_Excel.Range> { range });
                            }
                        }
                    }
                }
            }

            Globals.ExcelApplication.GetApp().StatusBar = false;
            // Sidebar presentation below

            if (!hasCandidates)
            {
                TreeLogViewModel.Current.Message = "No cells could be found that can be combined into an array.";
                return;
            }

            TreeLogViewModel.Current.Message = "The following formulas might be able to be combined into an array. Click on a formula to view cells.";
            // Regroups keys by worksheet for display by splitting at the first ':'. Excel does not
            // allow ':' in sheet names, so that colon is the separator even when the formula
            // contains one.
            foreach (string fml in _mapFormulaWithAdjacentRanges.Keys)
            {
                int indexOfFunction = fml.IndexOf(":");
                string wrkShtName = fml.Substring(0, indexOfFunction);
                if (listToPresent.ContainsKey(wrkShtName))
                {
                    listToPresent[wrkShtName].Add(fml.Substring(indexOfFunction + 1));
                }
                else
                {
                    listToPresent.Add(wrkShtName, new List<string> { fml.Substring(indexOfFunction + 1) });
                }
            }
                           
            // Each worksheet becomes a topic. Its links show the formula part and carry the
            // rebuilt full key as their tag, which SelectArrayCandidatesInWrkSht looks up.
            foreach (KeyValuePair<string, List<string>> entry in listToPresent)
            {
                TreeLogViewModel.Current.OpenTopic(entry.Key);
                foreach (string fml in entry.Value)
                {
                    TreeLogViewModel.Current.AddHyperlink(fml, entry.Key + ":" + fml);
                }
                TreeLogViewModel.Current.CloseTopic();
            }
            return;
        }

        /// <summary>
        /// Selects all stored areas for a link tag on their worksheet. Returns without selecting
        /// when the active workbook differs from the one last searched, when the tag is unknown, or
        /// when the user declines to unhide the sheet.
        /// </summary>
        public static void SelectArrayCandidatesInWrkSht(string tag)
        {
                try
                {

                    _Workbook activeWorkbook = Globals.ExcelApplication.ActiveWorkbook;

                    // A different active workbook means the stored ranges belong elsewhere, so the
                    // log is cleared and the user is asked to search again.
                    if (_latestProcessedWrkBk != activeWorkbook)
                    {
                        CustomDialog.ShowMessage("The results are stale! Please re-run the Workbook Optimization utility under the Help Tab.");
                        TreeLogViewModel.Clear();
                        return;
                    }

                    if (!_mapFormulaWithAdjacentRanges.ContainsKey(tag))
                    {
                        return;
                    }

                    _Excel.Range[] rangeArray = new _Excel.Range[30];
                    _Excel.Range unionOfRanges = null;

                    int index = 0;
                    // Every key begins with its sheet name, so all areas under one tag share a
                    // worksheet, and the first area's sheet stands for all of them.
                    _Worksheet worksheet = _mapFormulaWithAdjacentRanges[tag].First().Worksheet;
                    if (XlSheetVisibility.xlSheetVisible != worksheet.Visible)
                    {
                        string[] buttonlabels = { "Make sheet visible", "Ignore" };
                        // Button 0 makes the sheet visible; any other choice returns before
                        // anything is selected.
                        if (0 == CustomDialog.ShowDialog(string.Format("BelreVo"), string.Format("The cells are in a hidden worksheet - \"{0}\".\nDo you wish to make the worksheet visible?", worksheet.Name), buttonlabels))
                        {
                            worksheet.Visible = XlSheetVisibility.xlSheetVisible;
                        }
                        else
                        {
                            return;
                        }
                    }
                    // The sheet is activated before its ranges are selected, and selecting the
                    // active cell first replaces any existing selection.
                    worksheet.Activate();
                    Globals.ExcelApplication.ActiveCell.Select();

                    // Uses the same 30-slot batching as the search. With 31 areas, the first 30
                    // are unioned into U, slot 0 then holds U and slot 1 the 31st, and the tail
                    // loop unions U with itself and then adds the 31st.
                    foreach (_Excel.Range range in _mapFormulaWithAdjacentRanges[tag])
                    {
                        rangeArray[index++] = range;
                        if (index == 30)
                        {
                            unionOfRanges = StatisticsFindViewModel.UnionMaxRangeArray(rangeArray);
                            rangeArray = new _Excel.Range[30];
                            index = 0;
                            rangeArray[index++] = unionOfRanges;
                        }
                    }
                    for (int i = 0; i < index; i++)
                    {
                        unionOfRanges = StatisticsFindViewModel.UnionRanges(unionOfRanges, rangeArray[i]);
                    }
                    if (unionOfRanges != null)
                    {
                        unionOfRanges.Select();
                    }
                }
                catch (Exception Ex)
                {
                    TreeLogViewModel.Current.AddMessage("ERROR RUNNING INTERNAL CMD: Selecting array candidates - " + " " + Ex.Message);
                }
        }



    }
}
