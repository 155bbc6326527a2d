/*
 * Drives the formula edit pane inside Excel. Instances are built only through Create, which passes
 * a new object to the base class's Setup. Once connected, the pane listens for Excel context
 * changes and reloads the active cell's formula, but only while it is enabled and not active.
 * ContextManager and ContextDetector are set together on connect and cleared together on
 * disconnect; a null ContextManager marks the pane as disconnected. Preview and insert are blocked
 * when the identifier list holds too many identifiers, and the same condition greys out the
 * formula sections.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using System;
using Res = BelreVo.TaskPane.Panes.Insert.Properties.Resources;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class ExcelEditControlViewModel : EditControlViewModelBase
    {
        /// <summary>
        /// The constructor is private, so this is the only way to get an instance; the `as` cast
        /// returns null if Setup hands back an object of another type.
        /// </summary>
        public static ExcelEditControlViewModel Create()
        {
            return InsertControlViewModelBase.Setup(new ExcelEditControlViewModel()) as ExcelEditControlViewModel;
        }

        private ExcelEditControlViewModel() : base()
        {
        }

        /// <summary>
        /// Only an explicit true on the disabled flag fails the check; it then records
        /// AddInDisabled as the status so the pane can show why it did not start.
        /// </summary>
        protected override bool InitializationCheck()
        {
            if (FdsXlInterface.XllInfo.IsDisabled == true)
            {
                this.Status = StatusHandler.StatusValue.AddInDisabled;
                return false;
            }

            return true;
        }

        protected override OptionsViewModel CreateOptions()
        {
            return new ExcelEditOptionsViewModel();
        }

        /// <summary>
        /// The base setup runs first; the subscription then keeps EnableFormulas in step with every
        /// change to the identifier list.
        /// </summary>
        protected override void SetupOptionsAndViewModels()
        {
            base.SetupOptionsAndViewModels();
            _controller.EnableExcelInteraction();
            this.IdentifierListViewModel.IdentifiersChanged += DimFormulaSections;
        }

        protected override PreviewManagerBase CreatePreviewManager()
        {
            return new ExcelPreviewManager(true);
        }

        public override bool ShouldSkipPreview
        {
            get
            {
                // The conditions are checked in order and stop at the first true one, so Excel's
                // protection state is read only when the base class does not already skip the
                // preview.
                return base.ShouldSkipPreview
                    || Globals.ExcelApplication.IsInProtectedView
                    || Globals.ExcelApplication.IsActiveSheetProtected
                    || this.IdentifierListViewModel.HasTooManyIdentifiers;
            }
        }

        /// <summary>
        /// Listens to the context manager's changes; connecting again while connected does nothing.
        /// </summary>
        protected override void ConnectToOffice()
        {
            try
            {
                // The null check makes a repeated connect a no-op, so the handler is never
                // attached twice.
                if (ContextManager == null)
                {
                    ContextManager = Globals.ContextManager;
                    ContextDetector = new EditContextDetector();
                    ContextDetector.ContextChanged += OnExcelContentsChanged;
                    ContextDetector.Register(ContextManager);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override void DisconnectFromOffice()
        {
            try
            {
                // Both fields are cleared so that a later ConnectToOffice creates and registers a
                // fresh detector.
                if (ContextManager != null)
                {
                    ContextDetector.Unregister(Globals.ContextManager);
                    ContextDetector.ContextChanged -= OnExcelContentsChanged;
                    ContextDetector = null;
                    ContextManager = null;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Context changes are ignored while the pane is Active or disabled; otherwise the active
        /// cell's formula is reloaded, and any error is logged rather than passed back to the event
        /// source.
        /// </summary>
        private void OnExcelContentsChanged(object sender, EventArgs e)
        {
            try
            {
                if (this.Active == true)
                {
                    return;
                }

                if (this.IsEnabled == false)
                {
                    return;
                }

                EditCurrentFormula(false);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override string ActiveFormula
        {
            get
            {
                // The formula comes from the property that reads dynamic-array formulas in the
                // active cell.
                return Globals.ExcelApplication.DynamicArrayActiveCellFormula;
            }
        }

        /// <summary>
        /// Returning true tells the caller that this check set the status, here ActiveField when
        /// the active cell lies in an active field array; false leaves the status untouched.
        /// </summary>
        protected override bool CustomStatusCheck(ref StatusHandler.StatusValue statusValue)
        {
            string rowName;

            if (ActiveField.IsActiveCellInActiveFieldArray(out rowName) == true)
            {
                statusValue = StatusHandler.StatusValue.ActiveField;
                return true;
            }

            return false;
        }

        protected override OutputFormula CreateOutputFormula(string input)
        {
            // The active cell's array type is passed in so the output formula matches how the cell
            // holds its formula.
            return new ExcelOutputFormula(input, Globals.ExcelApplication.ActiveCellArrayType);
        }

        protected override void PrepareForPreview()
        {
            // Caching needs both an identifier and _fql; if either is null or empty, nothing is
            // cached and the previous info is kept.
            if (string.IsNullOrEmpty(this._identifier) || string.IsNullOrEmpty(_fql))
            {
                return;
            }

            // Data is pulled into the cache before the earlier preview info is cleared.
            FdsXlInterface.PullIntoCache(_identifier, _fql);
            ClearPreviousInfo();
        }

        public override bool ModifyFormulaImplementation()
        {
            return new ExcelEditOutputter(this).Execute();
        }

        protected override bool IsReadyForInsert()
        {
            // The base checks run first; when the identifier limit is exceeded, the user sees the
            // limit warning and the insert is refused.
            if (!base.IsReadyForInsert())
            {
                return false;
            }

            if (this.IdentifierListViewModel.HasTooManyIdentifiers)
            {
                FdsMessageBox.Show(this.IdentifierListViewModel.UserIdentifierLimitWarningString);
                return false;
            }

            return true;
        }

        private void DimFormulaSections(object sender, EventArgs e)
        {
            try
            {
                // Formulas stay enabled only while the identifier count is within the limit, and
                // going over the limit also clears any preview on screen.
                this.EnableFormulas = !this.IdentifierListViewModel.HasTooManyIdentifiers;

                if (this.IdentifierListViewModel.HasTooManyIdentifiers)
                {
                    ClearPreview();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
