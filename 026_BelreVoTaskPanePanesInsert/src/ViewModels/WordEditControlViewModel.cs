/*
 * Edit-mode view model for Word that follows the document selection and edits the formula of a
 * single selected active field. ConnectToOffice attaches a WordEditContextDetector to the global
 * context manager, and its events arrive in OnWordSelectionChanged. That method records the
 * field's syntax and GUID and reloads the editor. ModifyFormula then writes the edited formula
 * back to the field identified by the stored GUID through WordFormulaReplacer.
 */
namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    using BelreVo.TaskPane.FuelService;
    using BelreVo.TaskPane.Lib;
    using BelreVo.Utilities.Office;
    using BelreVo.Utilities.Office.Word;
    using System;
    using System.Collections.Generic;

    public class WordEditControlViewModel : EditControlViewModelBase
    {
        #region Fields
        private string _activeFormula;
        #endregion

        #region Constructors
        /// <summary>
        /// Instances are created only through Setup, which prepares the base view model. The
        /// protected constructor keeps callers from skipping that step.
        /// </summary>
        public static WordEditControlViewModel Create()
            => InsertControlViewModelBase.Setup(new WordEditControlViewModel()) as WordEditControlViewModel;
        #endregion

        #region Constructors
        protected WordEditControlViewModel()
        { }
        #endregion

        #region Properties

        protected override string ActiveFormula => this._activeFormula;

        protected string ActiveFormulaGuid { get; private set; }

        #endregion

        #region Methods

        protected override OptionsViewModel CreateOptions()
            => new WordEditOptionsViewModel();

        protected override PreviewManagerBase CreatePreviewManager()
            => new WordPreviewManager();

        /// <summary>
        /// Connection changes go to the base handler. A selection counts only when it holds exactly
        /// one object and that object is an ActiveFieldSelection; any other selection clears the
        /// tracked formula.
        /// </summary>
        private void OnWordSelectionChanged(object sender, EventArgs e)
        {
            if (e is ConnectionStatusChangedEventArgs cnnstatus)
            {
                this.OnConnectionStatusChanged(this, cnnstatus);
            }
            else if (e is ActiveObjectsSelectionChangedArgs args)
            {
                ActiveFieldSelection afselect = null;
                if (args.ActiveObjectsInSelection.Count == 1)
                {
                    afselect = args.ActiveObjectsInSelection[0] as ActiveFieldSelection;
                }

                if (afselect == null)
                {
                    this._activeFormula     = "";
                    this.ActiveFormulaGuid = "";
                    this.EditCurrentFormula(true);
                    return;
                }

                string syntax = afselect.Syntax;
                string guid   = afselect.Guid;

                // Reselecting the same field with the same syntax returns early, so the editor's
                // unsaved changes are not reloaded.
                if (syntax == this._activeFormula && guid == this.ActiveFormulaGuid)
                {
                    return;
                }

                this._activeFormula     = syntax;
                this.ActiveFormulaGuid = guid;
                this.EditCurrentFormula(false);
            }
        }

        /// <summary>
        /// Listens to the context manager's changes; connecting again while connected does nothing.
        /// </summary>
        protected override void ConnectToOffice()
        {
            try
            {
                // The null check makes a second connect do nothing, so the handler is not
                // subscribed twice.
                if (this.ContextManager == null)
                {
                    this.ContextManager = Globals.ContextManager;
                    this.ContextDetector = new WordEditContextDetector();
                    this.ContextDetector.ContextChanged += this.OnWordSelectionChanged;
                    this.ContextDetector.Register(this.ContextManager);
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
                // Disconnecting unregisters and unsubscribes before clearing both references, so a
                // later ConnectToOffice can attach again from scratch.
                if (this.ContextManager != null)
                {
                    this.ContextDetector.Unregister(this.ContextManager);
                    this.ContextDetector.ContextChanged -= this.OnWordSelectionChanged;

                    this.ContextDetector = null;
                    this.ContextManager  = null;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override OutputFormula CreateOutputFormula(string input) => new ActiveFieldOutputFormula(input);

        public override bool ModifyFormulaImplementation()
        {
            string guid = this.ActiveFormulaGuid;
            // With no active field selected there is nothing to replace, so the method returns
            // false without touching the document.
            if (string.IsNullOrEmpty(guid))
            {
                return false;
            }

            return new WordFormulaReplacer(this, guid).Execute();
        }

        public override void ModifyFormula()
        {
            try
            {
                // The identifier limit is checked first, so an over-limit formula produces only a
                // warning and leaves both the preview and the document unchanged.
                if (this.IdentifierListViewModel.HasTooManyIdentifiers)
                {
                    FdsMessageBox.Show(this.IdentifierListViewModel.UserIdentifierLimitWarningString);
                    return;
                }

                this.ClearPreview();

                List<string> outputStr = this.FormulaWorkspaceViewModel.FullOutput;

                // Only a non-empty first output line is stored as the previous selection contents,
                // before the field is replaced.
                if (outputStr?.Count > 0 && outputStr[0] != null && outputStr[0].Length > 0)
                {
                    this.SetPrevSelectionContents(outputStr[0]);
                }
                this.ModifyFormulaImplementation();
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error modifying a formula: ", ex);
            }
        }

        protected override void RefreshContext()
        {
            this.ContextManager.ForceContextRefresh();
        }

        protected override void SetupOptionsAndViewModels()
        {
            base.SetupOptionsAndViewModels();
            // Word formulas are restricted to single identifier mode, and Excel interaction is
            // switched off after the base setup has created the view models.
            this.IdentifierListViewModel.UseSingleIdentifierMode = true;
            this._controller.DisableExcelInteraction();
        }
        #endregion
    }
}
