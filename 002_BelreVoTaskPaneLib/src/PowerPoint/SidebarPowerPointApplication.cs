/*
 * Wraps a PowerPoint application object to answer questions about the current selection for a
 * sidebar: whether text is selected, which text frame or table cell holds it, and whether the
 * active view suits the sidebar. The text and table lookups go from the active window's selection
 * to the first selected shape and scan table cells for the first one marked selected. Most queries
 * catch COM exceptions and return false or null instead of throwing. The undo helpers read the
 * undo and redo list combo boxes from the command bars, run the Undo command, and poll those lists
 * until they change, so RestoreUndoUntil can undo step by step until a named entry has been
 * undone.
 */
using System;
using System.Threading;
using BelreVo.Utilities.Office.PowerPoint;
using Microsoft.Office.Interop.PowerPoint;
using System.Diagnostics;
using System.Text;
using BelreVo.Utilities.Atlas;
using Microsoft.Office.Core;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class SidebarPowerPointApplication : PowerPointApplication
    {
        /// <summary>
        /// Command-bar control IDs used to find the undo and redo list combo boxes; entry 1 of each
        /// list is read as the item the next Undo or Redo would act on.
        /// </summary>
        private const int UndoListControlId = 128;
        private const int RedoListControlId = 129;

        public SidebarPowerPointApplication(Application app) : base(app)
        {
        }

        public bool HasTextSelection
        {
            [DebuggerStepThrough]
            get
            {

                try
                {
                    // Each link is checked in turn; an exception from any of these reads lands in
                    // the catch and gives false.
                    if (PPTApp == null || PPTApp.ActiveWindow == null || PPTApp.ActiveWindow.Selection == null || PPTApp.ActiveWindow.Selection.TextRange == null)
                    {
                        return false;
                    }

                    string text = PPTApp.ActiveWindow.Selection.TextRange.Text;
                    // Requires exactly one selected shape, so a text range spanning several shapes
                    // reports false, and a selection where ShapeRange throws ends in the catch.
                    if (PPTApp.ActiveWindow.Selection.ShapeRange.Count != 1)
                    {
                        return false;
                    }
                    return true;
                }
                catch
                {
                    return false;
                }
            }
        }

        public bool IsSelectionInShapeRange
        {
            [DebuggerStepThrough]
            get
            {
                try
                {
                    // True whenever ShapeRange can be read without an exception; a missing window
                    // or selection falls to the catch and returns false.
                    return PPTApp.ActiveWindow.Selection.ShapeRange != null;
                }
                catch
                {
                    return false;
                }
            }
        }

        public bool HasEmptyTextSelection()
        {
            if (!HasTextSelection)
            {
                return false;
            }
            // A length of 0 means a caret inside one shape's text with no characters selected.
            return PPTApp.ActiveWindow.Selection.TextRange.Length == 0;
        }

        /// <summary>
        /// Unlike the neighbouring properties, this throws when nothing is found and lets COM
        /// errors pass through; SelectedTextFrameTextRange wraps it to turn those into null.
        /// </summary>
        public TextFrame SelectedTextFrame
        {
            get
            {
                Selection pptSel = PPTApp.ActiveWindow.Selection;
                // A text range with a parent is cast straight to TextFrame; otherwise the code
                // looks for a selected cell in a table in the first selected shape.
                if (pptSel.TextRange.Parent != null)
                {
                    return (TextFrame)pptSel.TextRange.Parent;
                }
                Shape shape = pptSel.ShapeRange[1];
                if (shape.HasTable == MsoTriState.msoTrue)
                {
                    // do Table stuff
                    Table table = shape.Table;
                    // Columns form the outer loop and rows the inner, and Cell takes the row
                    // first. With several cells selected the first in column order wins; e.g.
                    // cells at (row 2, col 1) and (row 1, col 2) return the one at (2, 1).
                    for (int i = 1; i <= table.Columns.Count; i++)
                    {
                        for (int p = 1; p <= table.Rows.Count; p++)
                        {
                            if (table.Cell(p, i).Selected)
                            {
                                return table.Cell(p, i).Shape.TextFrame;
                            }
                        }
                    }
                }
                throw new ApplicationException("Unable to find the selected TextFrame");
            }
        }

        public TextRange SelectedTextRange
        {
            get
            {
                if (!HasTextSelection)
                {
                    return null;
                }
                return PPTApp.ActiveWindow.Selection.TextRange;
            }
        }

        public TextRange SelectedTextFrameTextRange
        {
            get
            {
                try
                {
                    // Any exception from SelectedTextFrame, including its ApplicationException,
                    // yields null here.
                    TextFrame tf = SelectedTextFrame;

                    if (tf != null)
                        return tf.TextRange;
                }
                catch (Exception)
                {
                    // ignore
                }

                return null;
            }
        }

        public void RefreshSelectedActiveField()
        {
            try
            {
                // Failures are logged and not rethrown, so callers cannot tell whether the refresh
                // ran.
                Coi.ExecuteCoiAction("AF.APWUpdateSelAFs");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// True only for slide editing in a window whose class name is not "childClass". Outline
        /// and slide sorter views give false. Any exception is logged and also gives false.
        /// </summary>
        public bool IsSidebarSupportedView
        {
            get
            {
                try
                {
                    if (!AppIsValid() || !HasActiveWindow)
                    {
                        return false;
                    }

                    PpViewType viewType = ActiveWindow.ViewType;
                    // In normal view the window reports the combined view, so the view type of
                    // Panes[2] is used instead.
                    if (viewType == PpViewType.ppViewNormal)
                    {
                        viewType = ActiveWindow.Panes[2].ViewType;
                    }

                    IntPtr hwnd = (IntPtr)ActiveWindow.HWND;

                    // Side bar doesn't work in the outline or slide sorter view
                    StringBuilder className = new StringBuilder(256);
                    const int capacity = 256;

                    // A zero return means GetClassName failed. It is logged but the method
                    // continues with an empty class name, which never equals "childClass", so only
                    // the view type decides.
                    if (WinApi.GetClassName(hwnd, className, capacity) == 0)
                    {
                        TPLogger.Error("Unable to get PowerPoint ClassName for HWND: 0x" + hwnd.ToString("X8"));
                    }

                    return viewType == PpViewType.ppViewSlide && !className.ToString().Equals("childClass");
                }
                catch (Exception e)
                {
                    TPLogger.Error("Unable to get PowerPoint ViewType: " + e);
                }
                return false;
            }
        }

        public bool IsSelectionInNonEmptyTableCell
        {
            get
            {
                try
                {
                    var tableCellTextRange = SelectedTableCellTextRange;
                    if (tableCellTextRange == null)
                    {
                        return false;
                    }
                    // Cells that hold only whitespace count as empty.
                    return !string.IsNullOrWhiteSpace(tableCellTextRange.Text);
                }
                catch (Exception e)
                {
                    TPLogger.Error(e);
                    return false;
                }
            }
        }

        /// <summary>
        /// Returns the text range of the first selected cell, in column order, or null for
        /// non-table selections and on errors, which are logged.
        /// </summary>
        public TextRange SelectedTableCellTextRange
        {
            get
            {
                try
                {
                    if (!IsSelectionInShapeRange)
                    {
                        return null;
                    }

                    Selection pptSel = PPTApp.ActiveWindow.Selection;
                    // The Parent != null test rules out ordinary text selections, so this answers
                    // only on the same table path SelectedTextFrame falls back to.
                    if (pptSel == null || pptSel.TextRange == null || pptSel.TextRange.Parent != null || pptSel.ShapeRange == null || pptSel.ShapeRange.Count == 0)
                    {
                        return null;
                    }

                    Shape shape = pptSel.ShapeRange[1];
                    if (shape.HasTable != MsoTriState.msoTrue)
                    {
                        return null;
                    }

                    Table table = shape.Table;
                    for (int i = 1; i <= table.Columns.Count; i++)
                    {
                        for (int p = 1; p <= table.Rows.Count; p++)
                        {
                            if (table.Cell(p, i).Selected)
                            {
                                return table.Cell(p, i).Shape.TextFrame.TextRange;
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    TPLogger.Error(e);
                }

                return null;
            }
        }

        /// <summary>
        /// Undoes entries one at a time until an entry equal to name is reported as undone. It
        /// returns false at once if name is not in the undo list, and also if a single undo fails
        /// or times out. Because names can repeat, the loop stops at the first matching entry from
        /// the top.
        /// </summary>
        private bool RestoreUndoUntil(string name)
        {
            if (!HasUndoItemInStack(name))
            {
                // item already restored
                return false;
            }

            // we still have it in the undo stack
            while (true)
            {
                string restoredName;

                if (!RestoreUndo(out restoredName))
                    return false;

                if (restoredName == name)
                    return true;

                // A name that has left the list without being reported as undone is caught by this
                // check rather than looping forever.
                if (!HasUndoItemInStack(name))
                {
                    TPLogger.Error("The undo item " + name + " can no longer be found in the undo stack");
                    return false;
                }
            }
        }

        /// <summary>
        /// Runs one Undo through ExecuteMso and blocks until the undo/redo state visibly changes.
        /// The top undo entry from before the command is passed back through name, which stays ""
        /// on early failure.
        /// </summary>
        private bool RestoreUndo(out String name)
        {
            name = "";

            try
            {
                string undoItem, redoItem;

                GetUndoRedoItems(out undoItem, out redoItem);

                int undoCount;

                // No top entry (list missing, disabled or empty) or an unreadable count means
                // there is nothing to undo.
                if (undoItem == null || !GetUndoCount(out undoCount))
                    return false;

                // return the name of the item we restored
                name = undoItem;

                // Snapshots that the wait loop refreshes and compares with the values taken before
                // Undo.
                string undoItem2 = undoItem;
                string redoItem2 = redoItem;
                int undoCount2 = undoCount;

                PPTApp.CommandBars.ExecuteMso("Undo");

                // Polls every 20 ms, calling DoEvents so PowerPoint can process the command. It
                // stops once the count, the top undo entry or the top redo entry differs. After
                // more than 500 polls (at least about 10 seconds of sleeping) it logs a timeout
                // and returns false. If the lists become unreadable the loop breaks and the undo
                // counts as done.
                int attempt = 0;

                // wait here until it seems as though we had undone some item (item names used to determine need for restoring undos are not unique)
                while (undoCount2 > 0 && undoCount2 == undoCount &&
                    undoItem2 == undoItem && redoItem2 == redoItem)
                {
                    Thread.Sleep(20);
                    System.Windows.Forms.Application.DoEvents();
                    GetUndoRedoItems(out undoItem2, out redoItem2);

                    if (undoItem2 == null || !GetUndoCount(out undoCount2))
                        break;

                    attempt++;

                    if (attempt > 500)
                    {
                        TPLogger.Error("Timed out trying to detect that the undo happened.");
                        return false;
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }

            return false;
        }

        private bool HasUndoItemInStack(string name)
        {
            try
            {
                // Compares every entry of the undo list by exact string match; errors are logged
                // as warnings and treated as not found.
                var bar = PPTApp.CommandBars.FindControl(Type.Missing, UndoListControlId, Type.Missing, Type.Missing) as CommandBarComboBox;

                if (bar != null)
                {
                    for (int index = 1; index <= bar.ListCount; index++)
                    {
                        if (name == bar[index])
                            return true;
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Warn(e);
            }

            return false;
        }

        private void GetUndoRedoItems(out string undo, out string redo)
        {
            undo = GetComboControlFirstListItem(UndoListControlId);
            redo = GetComboControlFirstListItem(RedoListControlId);
        }

        private string GetComboControlFirstListItem(int id)
        {
            try
            {
                var bar = PPTApp.CommandBars.FindControl(Type.Missing, id, Type.Missing, Type.Missing) as CommandBarComboBox;

                // Gives null when the control is missing, disabled or empty, or when reading it
                // throws.
                if (bar != null && bar.Enabled && bar.ListCount >= 1)
                {
                    return bar[1];
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }

            return null;
        }

        /// <summary>
        /// The count is the number of entries in the undo list. If the control cannot be found or
        /// read, undoCount is 0 and the method returns false.
        /// </summary>
        [DebuggerStepThrough]
        private bool GetUndoCount(out int undoCount)
        {
            try
            {
                var bar = PPTApp.CommandBars.FindControl(Type.Missing, UndoListControlId, Type.Missing, Type.Missing) as CommandBarComboBox;

                if (bar != null)
                {
                    undoCount = bar.ListCount;
                    return true;
                }
            }
            catch (Exception)
            {
            }

            undoCount = 0;
            return false;
        }
    }
}
