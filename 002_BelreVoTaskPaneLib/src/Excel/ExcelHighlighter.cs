/*
 * Colors and previews a proposed output in Excel before it is committed: HighlightSelection paints
 * the target cells, PreviewContents writes the new contents into them, and Clear undoes both. The
 * nested Highlight records each cell's fill, number format and column width before painting, so
 * its Clear can put them back cell by cell. The outer class holds at most one Highlight, plus the
 * preview range and the saved original contents. Clear restores the highlight first, then erases
 * the preview and writes the saved contents back. When truncation is on, both the highlight and
 * the preview are limited per area by ReadOnlySettings.MaxPreviewSize.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Lib.Excel
{
    public class ExcelHighlighter : IExcelPreviewer
    {
        /// <summary>
        /// Set once by the constructor, and true by default; when true, highlights and previews are
        /// limited per area by ReadOnlySettings.MaxPreviewSize.
        /// </summary>
        private bool TruncateHighlight { get; set; }

        /// <summary>
        /// Null when nothing is highlighted; a new highlight is created only after Clear has
        /// restored the previous one.
        /// </summary>
        protected Highlight ActiveHighlight;     // Active highlight
        private Highlight.HighlightProps _highlightDef;   // Definition of our highlight
        private Highlight.HighlightProps _warningHighlightDef;  // definition of our warning highlight
        
        /// <summary>
        /// Contents of the output cells as they were before PreviewContents overwrote them; Clear
        /// writes them back and then drops both this field and _previewRange.
        /// </summary>
        private IExcelOutputRange _originalOutputRange;  // The original output range
        /// <summary>
        /// Set by PreviewContents and reset to null by Clear or by a failed save, so HasPreview
        /// tells whether there is anything to erase.
        /// </summary>
        private Range _previewRange;     // Actual COM range being "previewing"
        private bool HasPreview { get { return _previewRange != null; } } 

        /// <summary>
        /// Each fill is given both as a palette index and as a color value; ApplyToCell uses the
        /// index only for special indexes or when the environment lacks Color support.
        /// </summary>
        private const int GREEN_INDEX = 35;     
        private const int RED_INDEX = 38;
        private const int GREEN_COLOR = 13434828;  
        private const int RED_COLOR = 13408767; 

        internal ExcelHighlighter() : this(true) { }

        internal ExcelHighlighter(bool truncateHighlight)
        {
            TruncateHighlight = truncateHighlight;
            if (Globals.ExcelApplication == null)
            {
                throw new ArgumentNullException("appRef", "Excel monitor must be initialized with a valid application reference.");
            }

            _highlightDef = new Highlight.HighlightProps{ FillColor = GREEN_COLOR, FillColorIndex = GREEN_INDEX };
            _warningHighlightDef = new Highlight.HighlightProps{ FillColor = RED_COLOR, FillColorIndex = RED_INDEX };
            _previewRange = null;
        }

        /// <summary>
        /// Clears the highlight, dismisses any preview, and restores the original output range
        /// </summary>
        public void Dispose()
        {
            Clear();
        }

        /// <summary>
        /// Restores the screen to what the user previously had. Clears the highlights and clears
        /// the preview.
        /// </summary>
        public virtual void Clear()
        {
            try
            {
                // Restore any highlighted cells
                if (ActiveHighlight != null)
                {
                    // The true argument restores column widths as well as fills and number
                    // formats, before the reference is dropped.
                    ActiveHighlight.Clear(true);
                    ActiveHighlight = null;
                }

                // Clear the preview
                if (HasPreview)
                {
                    using (new ExcelDisableDisplayAlerts(Globals.ExcelApplication))
                    {
                        // Excel does not allow changing only part of a merged block, so the
                        // preview range is widened to its whole merged area before clearing.
                        if ((bool)_previewRange.MergeCells)
                        {
                            _previewRange = _previewRange.MergeArea;
                        }
                        _previewRange.ClearContents();

                        // The preview is erased first, then the saved contents are written over
                        // the same cells; with nothing saved the cells are left empty.
                        if (_originalOutputRange != null)
                        {
                            _originalOutputRange.SetContentsToExcel();
                        }
                    }

                    _previewRange = null;
                    _originalOutputRange = null;
                }
            }
            catch (Exception ex)
            {
                // All references are dropped even on failure, so the next Clear does not retry a
                // broken restore and the next highlight starts fresh.
                TPLogger.Warn("Error clearing highlight", ex);
                ActiveHighlight = null;
                _previewRange = null;
                _originalOutputRange = null;
            }
        }

        /// <summary>
        /// Returns true, where ExcelNoPreviewer returns false.
        /// </summary>
        public bool RequiresOutputRange
        {
            get { return true; }
        }

        /// <summary>
        /// This function may be called either by the Highlighter class itself or by one of its
        /// child classes.
        /// This applies a highlight to the selection
        /// </summary>
        /// <param name="range"></param>
        public virtual void HighlightSelection(IExcelOutputRange range)
        {
            HighlightSelection(range, _highlightDef);
        }

        /// <summary>
        /// applies a warning highlighter to the output range
        /// </summary>
        public virtual void WarningHighlightSelection(IExcelOutputRange range)
        {
            HighlightSelection(range, _warningHighlightDef);
        }

        /// <summary>
        /// Both public highlight methods end up here and differ only in the fill passed in.
        /// </summary>
        protected void HighlightSelection(IExcelOutputRange range, Highlight.HighlightProps highlightProps)
        {
            // These two branches only log the state found; they do not change what follows.
            if (ActiveHighlight == null)
            {
                TPLogger.Info("HighlightSelection: no active highlight");
            }
            else if (ActiveHighlight.TargetRange == null)
            {
                TPLogger.Info("HighlightSelection: no saved Target Range");
            }

            // Remove any existing highlight 
            if (ActiveHighlight != null)
            {
                // Clear also erases any preview, so highlighting again while a highlight is active
                // removes that preview too; with no active highlight, an existing preview is left
                // in place.
                Clear();
            }

            try
            {
                Range excelRange = range.GenerateRangeObject();
                // A null range leaves nothing highlighted, because any earlier highlight was
                // already cleared above.
                if (excelRange == null)
                {
                    return;
                }

                Range outRange = null;
                if (TruncateHighlight)
                {
                    // Truncation is done on the COM range here, while PreviewContents truncates
                    // the IExcelOutputRange itself through GetTruncatedRange.
                    TruncateRange(
                        excelRange,
                        out outRange,
                        ReadOnlySettings.MaxPreviewSize);
                }
                else
                {
                    outRange = excelRange;
                }


                TPLogger.Info("Applying highlight to range " + outRange.SafeGetAddress());

                // Now highlight the desired preview range
                ActiveHighlight = new Highlight(highlightProps, outRange);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the range unchanged when it is null or when no area is larger than newSize in
        /// either direction; with newSize 100, a single 50 by 80 area comes back as the same
        /// object.
        /// </summary>
        private void TruncateRange(
            Range range,
            out Range outRange,
            int newSize)
        {
            if (range == null)
            {
                outRange = range;
                return;
            }

            bool doTruncation = false;

            // check to see if any of our sub-areas exceed the new max size
            foreach (Range e in range.Areas)
            {
                if (e.Columns.Count > newSize ||
                    e.Rows.Count > newSize)
                {
                    doTruncation = true;
                    break;
                }
            }

            // If no truncation is required, just return the original range
            if (doTruncation == false)
            {
                outRange = range;
                return;
            }


            outRange = null;

            // Otherwise each area, oversized or not, is rebuilt from its top-left cell, and the
            // pieces are joined with Union so a multi-area selection stays one Range.
            foreach (Range e in range.Areas)
            {
                Range eRange = null;
                // new range has the same starting row and column top-left as the current one
                // but may have a different height and width
                int newHeight = e.Rows.Count - 1;
                int newWidth = e.Columns.Count - 1;

                // if the height exceeds the newSize, truncate it
                if (newHeight > newSize)
                {
                    newHeight = newSize;
                }

                if (newWidth > newSize)
                {
                    newWidth = newSize;
                }

                Range topLeftRange = (Range)e[1, 1];
                // Range[first, last] builds the rectangle spanned by the two corner cells.
                eRange = e.Application.Range[
                    topLeftRange,
                    topLeftRange.get_Offset(
                        newHeight,
                        newWidth)];

                // now add it to the outRange
                if (eRange != null)
                {
                    // The first piece seeds the result because Union needs two ranges to combine.
                    if (outRange == null)
                    {
                        outRange = eRange;
                    }
                    else
                    {
                        outRange = Globals.ExcelApplication.Union(outRange, eRange);
                    }
                }
            }
        }

        /// <summary>
        /// PreviewContents is called telling us to preview the passed in Range Object.
        /// It should only be called after HighlightSelection
        /// </summary>
        public bool PreviewContents(IExcelOutputRange range)
        {
            // Only the written contents are truncated; the original contents saved below come from
            // the full, untruncated range.
            IExcelOutputRange outRange = null;
            if (TruncateHighlight)
            {
                outRange = range.GetTruncatedRange(
                                               ReadOnlySettings.MaxPreviewSize);
            }
            else
            {
                outRange = range;
            }

            if (outRange== null)
            {
                // no range
                return false;
            }

            // get our preview range and set the contents
            _previewRange = outRange.GenerateRangeObject();

            using (new ExcelDisableDisplayAlerts(Globals.ExcelApplication))
            {
                try
                {
                    // If saving fails, no preview is written, so the cells keep their contents.
                    _originalOutputRange = range.GetCurrentFormulaRange(false, true);
                    // The cells that currently hold the output are emptied before the new contents
                    // are written.
                    Range notShifted = _originalOutputRange.GenerateRangeObject();
                    Globals.ExcelApplication.ClearRangeOrCellContents(notShifted);
                }
                catch (Exception ex)
                {
                    TPLogger.Error("Error saving original contents and clearing it", ex);
                    _originalOutputRange = null;
                    _previewRange = null;
                    return false;
                }
                // return output range on success, null on failure
                return outRange.SetContentsToExcel();
            }
        }

        /// <summary>
        /// This class is responsible for taking a selection and highlighting it
        /// </summary>
        protected class Highlight
        {
            /// <summary>
            /// The range that was painted; it becomes null once Clear has run, which turns a second
            /// Clear into a no-op.
            /// </summary>
            public Range TargetRange { get; private set; }
            /// <summary>
            /// Holds one array per area, in the order Areas enumerates them, each indexed [row,
            /// column] from the area's top-left cell; Clear relies on the same order.
            /// </summary>
            private List<HighlightProps[,]> _prevProps;     // the previous highlight properties per area
            /// <summary>
            /// Read once during capture and then used for both painting and restoring.
            /// </summary>
            private bool _supportsFillColor;           // Does this environment support the Color attribute of Interior

            /// <summary>
            /// Describes a fill to apply and also stores one cell's saved state; ApplyToCell reads
            /// only the two fill fields, so NumberFormat and Width matter only for saved state.
            /// </summary>
            public struct HighlightProps
            {
                public int FillColor;
                public int FillColorIndex;
                public object NumberFormat;
                public object Width;
            }

            /// <summary>
            /// Capture has to run before painting, or the saved state would be the highlight
            /// itself.
            /// </summary>
            public Highlight(HighlightProps applyProps, Range excelPreviewRange)
            {
                CaptureOutputRangeProperties(excelPreviewRange);
                ApplyHighlight(applyProps, excelPreviewRange);
            }

            /// <summary>
            /// This stores the original properties of the output range
            /// </summary>
            private void CaptureOutputRangeProperties(Range targetRange)
            {
                _prevProps = new List<HighlightProps[,]>();
                try
                {
                    _supportsFillColor = Globals.ExcelApplication.SupportsFillColor;

                    // Reads cell by cell through COM, so the cost grows with the number of cells;
                    // a 2 by 3 area fills a [2,3] array with six reads.
                    foreach (Range targetRangeArea in targetRange.Areas)
                    {
                        int height = targetRangeArea.Rows.Count;
                        int width = targetRangeArea.Columns.Count;
                        HighlightProps[,] props = new HighlightProps[height, width];

                        // Iterate over the selection and record the color information
                        Range topLeft = targetRangeArea[1, 1];
                        for (int row = 0; row < height; row++)
                        {
                            for (int col = 0; col < width; col++)
                            {
                                Range target = topLeft.get_Offset(row, col);
                                // A cell with no fill reports a special index, which later lets
                                // ApplyToCell restore the cell as unfilled instead of giving it a
                                // color.
                                props[row, col].FillColorIndex = Convert.ToInt32(target.Interior.ColorIndex);
                                props[row, col].FillColor = Convert.ToInt32(target.Interior.Color);
                                props[row, col].NumberFormat = target.NumberFormat;
                                props[row, col].Width = target.ColumnWidth;
                            }
                        }

                        _prevProps.Add(props);
                    }
                }
                catch (Exception ex)
                {
                    TPLogger.Error("Error capturing range properties", ex);
                    // The exception is rethrown so that no Highlight exists with only a partial
                    // record to restore from.
                    throw new ArgumentException("Invalid constructor args", ex);
                }
            }

            /// <summary>
            /// Highlights the passed in target
            /// </summary>
            /// <param name="applyProps"></param>
            /// <param name="targetRange"></param>
            private void ApplyHighlight(HighlightProps applyProps, Range targetRange)
            {
                try
                {
                    TargetRange = targetRange;
                    using (new ExcelDisableScreenUpdate(Globals.ExcelApplication))
                    using (new ExcelDisableDisplayAlerts(Globals.ExcelApplication))
                    {
                        // Each area is painted with one call on the whole area, not cell by cell.
                        foreach (Range targetRangeArea in targetRange.Areas)
                        {
                            ApplyToCell(targetRangeArea, applyProps);
                        }
                    }
                }
                catch (Exception ex)
                {
                    TPLogger.Error(ex);
                }
            }

            /// <summary>
            /// Clears the highlight
            /// </summary>
            /// <param name="undoColumnWidths"></param>
            public void Clear(bool undoColumnWidths)
            {
                if (TargetRange != null)
                {
                    try
                    {


                        using (new ExcelDisableScreenUpdate(Globals.ExcelApplication))
                        using (new ExcelDisableDisplayAlerts(Globals.ExcelApplication))
                        {
                            int areaCounter = 0;
                            foreach (Range targetRangeArea in TargetRange.Areas)
                            {
                                Range topLeft = targetRangeArea[1, 1];
                                // Areas with no saved array are skipped rather than indexed out of
                                // range.
                                if (_prevProps.Count > areaCounter)
                                {
                                    for (int i = 0; i < targetRangeArea.Rows.Count; i++)
                                    {
                                        for (int j = 0; j < targetRangeArea.Columns.Count; j++)
                                        {
                                            Range target = topLeft.get_Offset(i, j);
                                            ApplyToCell(target, _prevProps[areaCounter][i, j]);
                                            // Number format, and column width when requested, are
                                            // restored here and not in ApplyToCell, because
                                            // painting never changes them.
                                            target.NumberFormat = _prevProps[areaCounter][i, j].NumberFormat;
                                            if (undoColumnWidths)
                                            {
                                                // The width is written once per cell, so a column
                                                // receives it once for each row of the area.
                                                target.ColumnWidth = _prevProps[areaCounter][i, j].Width;
                                            }
                                        }
                                    }
                                }
                                areaCounter++;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        TPLogger.Error(ex);
                    }
                    finally
                    {
                        // Runs even after an error, so the same Highlight is never restored twice.
                        TargetRange = null;
                    }
                }
            }

            // check for either xlColorIndexAutomatic or xlColorIndexNone
            private bool IsSpecialIndex(int index)
            {
                // The enum values are converted to int because the saved index is stored as an
                // int.
                return index == Convert.ToInt32(XlColorIndex.xlColorIndexAutomatic) ||
                       index == Convert.ToInt32(XlColorIndex.xlColorIndexNone);
            }

            private void ApplyToCell(Range targetCell, HighlightProps props)
            {
                try
                {
                    // Special indexes such as none are restored through ColorIndex, so an unfilled
                    // cell stays unfilled and does not take the captured color value; without
                    // Color support, indexes are used for every cell.
                    if (IsSpecialIndex(props.FillColorIndex) || !_supportsFillColor)
                    {
                        targetCell.Interior.ColorIndex = (object)props.FillColorIndex;
                    }
                    else
                    {
                        targetCell.Interior.Color = (object)props.FillColor;
                    }
                }
                catch (Exception ex)
                {
                    // A failed cell is logged and skipped, so one bad cell does not stop the rest
                    // of an area from being painted or restored.
                    TPLogger.Warn("Failed to apply color to cell ", ex);
                }
            }
        }
    }
}
