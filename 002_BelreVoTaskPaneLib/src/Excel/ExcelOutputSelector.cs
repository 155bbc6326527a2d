/*
 * Shows an output range by selecting it in Excel, then puts the user's earlier selection back.
 * HighlightSelection saves the current selection and active cell before selecting the range, Clear
 * restores them and forgets them, and Dispose calls Clear. Warnings use the same selection, and
 * previews write nothing.
 */
using System;
using Application = Microsoft.Office.Interop.Excel.Application;
using Range = Microsoft.Office.Interop.Excel.Range;

namespace BelreVo.TaskPane.Lib.Excel
{
    /// <summary>
    /// Highlights the outputted range on good output, preview, or a warning
    /// </summary>
    public class ExcelOutputSelector : IExcelPreviewer, IDisposable
    {
        private Range _previousSelection;
        private Range _previousActiveCell;
        private readonly Application _app;

        internal ExcelOutputSelector(Application appRef)
        {
            try
            {
                _app = appRef;
            }
            catch (Exception e)
            {
                TPLogger.Error("Error initializing ExcelOutputSelector", e);
            }
        }

        public bool RequiresOutputRange
        {
            get { return true; }
        }

        public void HighlightSelection(IExcelOutputRange range)
        {
            // The selection is saved only when it is a cell range; a chart or shape leaves this
            // null, and Clear then restores nothing. A second call overwrites the state saved by
            // the first.
            _previousSelection = Globals.ExcelApplication.Selection as Range;
            _previousActiveCell = _app.ActiveCell;

            range.SelectRangeAndActiveCell();
        }

        public void WarningHighlightSelection(IExcelOutputRange range)
        {
            HighlightSelection(range);
        }

        public bool PreviewContents(IExcelOutputRange range)
        {
            return true;
        }

        public void Clear()
        {
            try
            {
                if (_previousSelection != null)
                {
                    _previousSelection.Select();
                    _previousActiveCell.Activate();
                }
            }
            catch (Exception e)
            {
                TPLogger.Error("Error clearing ExcelOutputSelector", e);
            }
            // Reset even when restoring fails, so a repeated Clear does nothing.
            _previousSelection = null;
        }

        public void Dispose()
        {
            try
            {
                Clear();
            }
            catch (Exception e)
            {
                TPLogger.Error("Error disposing ExcelOutputSelector", e);
            }
        }
    }
}
