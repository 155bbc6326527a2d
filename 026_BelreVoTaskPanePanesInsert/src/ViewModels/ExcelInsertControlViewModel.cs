/*
 * Excel flavour of the insert control. It is built through Create, which runs the base Setup on a
 * new instance. It then checks that the add-in is enabled, enables Excel interaction and listens
 * to the identifier list. While there are too many identifiers, previews are skipped, inserting is
 * refused with a warning, and the formula sections are disabled and their preview cleared. Inserts
 * and identifier output are handed to Excel outputter objects built on this view model.
 */
using System;
using System.Collections.Concurrent;

using BelreVo.TaskPane.Lib;
using static BelreVo.TaskPane.Lib.Excel.FdsXlInterface;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class ExcelInsertControlViewModel : InsertControlViewModelBase
    {
        /// <summary>
        /// The constructor is protected, so this factory is the way to get a set-up instance; the
        /// cast yields null if Setup returns some other type.
        /// </summary>
        public static ExcelInsertControlViewModel Create()
        {
            var newVm = new ExcelInsertControlViewModel();
            return InsertControlViewModelBase.Setup(newVm) as ExcelInsertControlViewModel;
        }

        protected ExcelInsertControlViewModel() : base() { }

        protected override Boolean InitializationCheck()
        {
            // A disabled add-in stops initialization and sets the status the pane shows.
            if (XllInfo.IsDisabled == true) {
                Status = StatusHandler.StatusValue.AddInDisabled;
                return false;
            }
            return true;
        }

        protected override OptionsViewModel CreateOptions()
        {
            return new ExcelInsertOptionsViewModel();
        }
        
        protected override void SetupOptionsAndViewModels()
        {
            // The base setup runs first, so IdentifierListViewModel is read only after it; the
            // handlers here are then added on top.
            base.SetupOptionsAndViewModels();

            _controller.EnableExcelInteraction();
            IdentifierListViewModel.IdentifiersChanged += DimFormulaSections;
            IdentifierListViewModel.SendIdentifiersToExcel += (o, e) => InsertIdentifiers();
        }

        protected override PreviewManagerBase CreatePreviewManager()
        {
            return new ExcelPreviewManager(false);
        }

        public override Boolean ShouldSkipPreview
        {
            get
            {
                // True if any single condition holds: base skip, protected view, protected active
                // sheet, or too many identifiers.
                return base.ShouldSkipPreview ||
                    Globals.ExcelApplication.IsInProtectedView ||
                    Globals.ExcelApplication.IsActiveSheetProtected ||
                    IdentifierListViewModel.HasTooManyIdentifiers;
            }
        }
        
        protected override void InsertImplementation()
        {
            (new ExcelInsertOutputter(this)).Execute();
        }

        protected override Boolean IsReadyForInsert()
        {
            // The base checks must pass before the identifier limit is tested; over the limit, the
            // user sees the warning text and nothing is inserted.
            if (base.IsReadyForInsert() == false) {
                return false;
            }

            if (IdentifierListViewModel.HasTooManyIdentifiers)
            {
                FdsMessageBox.Show(IdentifierListViewModel.UserIdentifierLimitWarningString);
                return false;
            }
            return true;
        }

        private void InsertIdentifiers()
        {
            try
            {
                // Without an Office connection nothing is sent; any error is logged and not
                // rethrown to the event source.
                if (!Globals.ConnectedToOffice) { return; }
                (new ExcelIdentifierOutputter(this)).Execute();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void DimFormulaSections(Object sender, EventArgs e)
        {
            try
            {
                // Formulas are enabled again once the identifier count is back under the limit,
                // but a cleared preview is not rebuilt here.
                this.EnableFormulas = !IdentifierListViewModel.HasTooManyIdentifiers;
                if (IdentifierListViewModel.HasTooManyIdentifiers)
                {
                    this.ClearPreview();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
