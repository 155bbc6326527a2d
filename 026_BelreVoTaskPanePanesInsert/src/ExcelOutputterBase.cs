/*
 * Runs one Excel output as a fixed pipeline. It checks Excel's state, asks the generator whether
 * output is possible, builds the output range, validates the target area and asks before
 * overwriting. It then writes inside one undo wrapper, logs usage and moves the cursor past the
 * result. Subclasses override the undo label, the range ignored by the checks, the clear-area
 * test, the write and the cursor direction. Failures show a message and make Execute return false.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Panes.Insert
{
    public abstract class ExcelOutputterBase : OutputterBase
    {
        protected abstract string UndoText { get; }

        protected ExcelOutputterBase(InsertControlViewModelBase vm, IExcelOutputGenerator outputGenerator, OutputUsageLogger outputUsageLogger)
            : base(vm, outputGenerator, outputUsageLogger)
        {
        }

        #region 

        protected ExcelInsertControlViewModel ExcelInsertControlViewModel => _vm as ExcelInsertControlViewModel;
        protected IExcelOutputGenerator ExcelOutputGenerator => _outputGenerator as IExcelOutputGenerator;
        internal SidebarExcelApplication TestApp { get; set; }
        /// <summary>
        /// TestApp, when set, replaces Globals.ExcelApplication only in the dynamic-array check.
        /// The other calls in this class use Globals directly.
        /// </summary>
        protected SidebarExcelApplication App => TestApp ?? Globals.ExcelApplication;

        #endregion

        #region execute helpers

        public override bool Execute()
        {
            try
            {
                if (!IsExcelReadyForInsert()) return false;

                // Runs before CanOutput and generation, which both read these view models.
                _vm.FlushPendingEvents();
                string reason;
                if (!_outputGenerator.CanOutput(_vm.IdentifierListViewModel, _vm.FormulaWorkspaceViewModel, out reason))
                {
                    DisplayFailureMessage(reason);
                    return false;
                }

                var output = ExcelOutputGenerator.GenerateExcelOutput(_vm.IdentifierListViewModel, _vm.FormulaWorkspaceViewModel, _vm.Options);

                // A null output returns false silently, while output without content shows the
                // generic failure message.
                if (output == null)
                    return false;

                if (!output.HasContent)
                {
                    DisplayFailureMessage();
                    return false;
                }

                // The preview is cleared before the area checks, so it stays cleared even if a
                // later check returns false.
                _vm.ClearPreview();

                var ignoreRange = GetIgnoreRange(output);

                if (!output.IsTargetAreaOkayForOutput(ignoreRange, out reason))
                {
                    DisplayFailureMessage(reason);
                    return false;
                }

                //NOTE: For ticket #88338, must remove "formula-sacrificial" cells from the computations of isTargetAreaClear 
                //      and DisplayOverwriteMessage, because for dynamic array aware applications (like Excel 2021), those 
                //      unused cells will contain formulas that have spilled over (from the initial formula)
                bool isOutputTargetAreaClear = IsTargetAreaClear(output, ignoreRange);
                // This stays false when the area is clear, so ClearTargetArea runs only after the
                // user accepts the overwrite prompt.
                bool confirmOverwrite = false;

                if (!isOutputTargetAreaClear)
                {
                    reason = Resources.OutputterOverwriteMsg;
                    confirmOverwrite = DisplayOverwriteMessage(reason);
                    Globals.PaneManager.GiveFocus();  // Give focus back to Sidebar after above displayed message box
                    if (!confirmOverwrite)
                        return false;
                }

                // Clearing and writing happen inside the same undo wrapper labelled by UndoText.
                using (output.UndoWrapper(UndoText))
                {
                    if (confirmOverwrite)
                        output.ClearTargetArea();

                    PerformInsert(output);
                }

                // Logging and ResetUI run only after PerformInsert returns. An OutputException
                // from the write skips both, and its message is shown.
                _outputUsageLogger.LogUsage();

                ResetUI(output);

                return true;
            }
            catch (OutputException e)
            {
                DisplayFailureMessage(e.Message);
                return false;
            }
            catch (System.Exception e)
            {
                // Unexpected exceptions get the generic message and are logged. OutputException
                // messages are shown as they are, without logging.
                DisplayFailureMessage();
                TPLogger.Error(e);
                return false;
            }
        }

        /// <summary>
        /// Null means no cells are excluded from the checks; ExcelEditOutputter returns the current
        /// formula range instead.
        /// </summary>
        protected virtual IExcelOutputRange GetIgnoreRange(IExcelOutputRange output)
        {
            return null;
        }

        internal virtual bool IsTargetAreaClear(IExcelOutputRange output, IExcelOutputRange ignoreRange)
        {
            if (App.IsDynamicArrayAware)
            {
                // In dynamic-array-aware Excel, only the range from GetTruncatedRange(1) is
                // tested, matching the note in Execute about spilled cells.
                IExcelOutputRange truncatedOutputRange = output.GetTruncatedRange(1);
                return truncatedOutputRange.IsTargetAreaClear(ignoreRange);
            }
            return output.IsTargetAreaClear(ignoreRange);
        }

        protected virtual void ResetUI(IExcelOutputRange output)
        {
            // Example: a 3-wide, 5-tall output moves the active cell right 3 columns or down 5
            // rows.
            if (ShouldMoveCursorHorizontallyAfterOutput(output))
                Globals.ExcelApplication.MoveActiveCell(0, output.Width);
            else
                Globals.ExcelApplication.MoveActiveCell(output.Height, 0);
            Globals.PaneManager.GiveFocus();  // Give focus back to Sidebar after dynamically changing the selection
        }

        protected virtual bool ShouldMoveCursorHorizontallyAfterOutput(IExcelOutputRange output)
        {
            return _vm.Options.VerticalLayout;
        }

        /// <summary>
        /// A false result from SetContentsToExcel becomes an OutputException with the bad-syntax
        /// message, which Execute shows.
        /// </summary>
        protected virtual void PerformInsert(IExcelOutputRange output)
        {
            if (!output.SetContentsToExcel()) 
                throw new OutputException(Resources.OutputterBadSyntaxError);
        }

        /// <summary>
        /// Checks run in order and stop at the first failure. Every failing check except AppIsValid
        /// shows its own message.
        /// </summary>
        protected bool IsExcelReadyForInsert()
        {
            if (!Globals.ExcelApplication.AppIsValid())
                return false;

            if (Globals.ExcelApplication.IsInProtectedView)
            {
                FdsMessageBox.Show(Resources.OutputterProtectedMsg);
                return false;
            }

            if (!Globals.ExcelApplication.HasActiveWorkbook)
            {
                FdsMessageBox.Show(Resources.OutputterNoWorkbookMsg);
                return false;
            }

            if (Globals.ExcelApplication.IsActiveSheetProtected)
            {
                FdsMessageBox.Show(Resources.OutputterProtectedActiveSheetMsg);
                return false;
            }

            if (AbortForExcelInEditMode())
                return false;

            return true;
        }

        private static bool AbortForExcelInEditMode()
        {
            if (Globals.ExcelApplication.IsInEditMode)
            {
                FdsMessageBox.Show(Resources.ExitEditMode);
                // After the edit-mode message, focus goes back to Excel rather than the sidebar.
                Globals.ExcelApplication.GiveExcelFocus();
                return true;
            }
            return false;
        }

        #endregion
    }
}
