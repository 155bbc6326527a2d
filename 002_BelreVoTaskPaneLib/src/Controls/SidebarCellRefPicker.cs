/*
 * Adapts the shared cell-reference picker to the sidebar: it is built against
 * Globals.ExcelApplication, preselects the cell from an existing address and, after the picker is
 * cleaned up, restores the sidebar pane. Pane restoration runs after the base cleanup, whether the
 * user confirmed or cancelled.
 */
using System;
using System.Windows;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.Utilities.Office.CellRefPicker;

namespace BelreVo.TaskPane.Lib.Controls
{
    public class SidebarCellRefPicker : CellRefPickerForm
    {
        public SidebarCellRefPicker(bool useRangeSelection)
            : base(useRangeSelection, Globals.ExcelApplication)
        {
        }

        public bool IsInExcel
        {
            get
            {
                return AppDependentObjectFactory.IsAppAvailable;
            }
        }

        public override void Initialize(string currCellRefAddress)
        {
            // The address is parsed into an expression so the picker can select its Key rather
            // than the raw text.
            SingleCellReferenceExpression uiCellRefExpr = new SingleCellReferenceExpression();
            uiCellRefExpr.SetExpression(currCellRefAddress);
            SelectCell(uiCellRefExpr.Key);
        }

        private void ReEnableSidebar()
        {
            try
            {
                IPaneManager tpManager = Globals.PaneManager;
                if (tpManager != null)
                {
                    // Visible is only set when the pane is hidden, so an already visible pane is
                    // not shown again, while Enable and TakeFocus always run.
                    if (tpManager.Visible == false)
                    {
                        // Reshow the sidebar because the cell ref picker was cancelled by the user
                        tpManager.Visible = true;
                    }
                    tpManager.Enable();
                    tpManager.TakeFocus();
                }
            }
            catch (Exception ex) { TPLogger.Error(ex); }
        }

        protected override void OnCellRefPickerCleanedUp()
        {
            base.OnCellRefPickerCleanedUp();

            ReEnableSidebar();
        }

        protected override bool ShouldReturnActiveCellWhenAllCellsAreSelected
        {
            get
            {
                // RAPTOR 241486: Fix problem where CellRefPicker returns empty string where no
                // cells were selected when expected behavior returns the active cell address
                return true;
            }
        }
    }
}
