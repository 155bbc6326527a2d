/*
 * Edits PowerPoint active fields. It listens to the context manager and, when the selected active
 * field's syntax or identifier changes, reloads it through the base edit pipeline. For previews,
 * an unchanged field is highlighted in place; otherwise the preview manager is given the field's
 * previous identifier, ticker, formula, format and layout. Write-back replaces the field found by
 * its identifier through PowerPointFormulaReplacer.
 */
using System;
using System.Drawing;
using System.Windows.Controls;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office.PowerPoint;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public partial class PowerPointEditControlViewModel : EditControlViewModelBase
    {
        /// <summary>
        /// Backs a bindable property; every assignment raises a change notification, even when the
        /// value is the same.
        /// </summary>
        bool _isContextSelectorVisible;

        /// <summary>
        /// Set only by OnPowerPointSelectionChanged. It is empty when the selection is not an
        /// active field, which makes the base report EditingNotAvailable.
        /// </summary>
        private string _activeFormula;
        private string _activeFormulaGuid;

        /// <summary>
        /// Object that PreviewUnchangedFormula highlighted, kept so it can be un-highlighted when
        /// the preview clears.
        /// </summary>
        protected ActiveFieldSelection _highlightedActiveObject;

        public static PowerPointEditControlViewModel Create()
        {
            return Setup(new PowerPointEditControlViewModel()) as PowerPointEditControlViewModel;
        }

        protected override void SetupOptionsAndViewModels()
        {
            base.SetupOptionsAndViewModels();

            // Edits hold one identifier at a time.
            IdentifierListViewModel.UseSingleIdentifierMode = true;

            // editing should always disable Excel interaction
            _controller.DisableExcelInteraction();
        }

        protected override OptionsViewModel CreateOptions()
        {
            return new PowerPointEditOptionsViewModel();
        }

        protected override PreviewManagerBase CreatePreviewManager()
        {
            return new PowerPointEditPreviewManager();
        }

        public bool IsContextSelectorVisible
        {
            get { return _isContextSelectorVisible; }
            set
            {
                _isContextSelectorVisible = value;
                OnPropertyChanged("IsContextSelectorVisible");
            }
        }

        /// <summary>
        /// Everything is detached only when a ContextManager exists; both references are set to
        /// null so a later reconnect starts from a clean state.
        /// </summary>
        /// <summary>
        /// Listens to the context manager's changes; connecting again while connected does nothing.
        /// </summary>
        protected override void ConnectToOffice()
        {
            try
            {
                if (ContextManager == null)
                {
                    ContextManager = Globals.ContextManager;
                    ContextDetector = new EditContextDetector();
                    ContextDetector.ContextChanged += OnPowerPointSelectionChanged;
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
                // clean up Office connections
                if (ContextManager != null)
                {
                    ContextDetector.Unregister(ContextManager);
                    ContextDetector.ContextChanged -= OnPowerPointSelectionChanged;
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
        /// Reloads only when the syntax or the identifier changes. Two fields with identical syntax
        /// but different identifiers still trigger a reload. The forced update bypasses the base
        /// unchanged-text shortcut.
        /// </summary>
        private void OnPowerPointSelectionChanged(object sender, EventArgs e)
        {
            try
            {
                if (!IsEnabled) { return; }

                string updatedFormula = "";
                string updatedGuid = "";

                // Any other selection type yields empty strings, so moving off a field clears the
                // editors.
                if (ContextManager.CurrentSelectionContext == ContextSelectionType.PowerPointActiveField)
                {
                    var af = ContextManager.CurrentSelectionInfo.SelectedObject as ActiveFieldSelection;
                    if (af != null)
                    {
                        updatedFormula = af.Syntax;
                        updatedGuid = af.Guid;
                    }
                }

                if (updatedFormula != _activeFormula || updatedGuid != _activeFormulaGuid)
                {
                    _activeFormula = updatedFormula;
                    _activeFormulaGuid = updatedGuid;
                    EditCurrentFormula(true);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override string ActiveFormula
        {
            get { return _activeFormula; }
        }

        protected string ActiveFormulaGuid
        {
            get { return _activeFormulaGuid; }
        }

        // if we don't change fql or identifiers, make sure a display is displayed
        protected override void PreviewUnchangedFormula()
        {
            // The highlight colour comes from a setting read as an ARGB integer.
            _highlightedActiveObject = ContextManager.CurrentSelectionInfo.SelectedObject as ActiveFieldSelection;
            if (_highlightedActiveObject != null)
            {
                _highlightedActiveObject.Highlight(Color.FromArgb(PowerPointSidebarSettings.SelectorHighlightColor.Value));
            }
        }

        protected void ClearHighlightedActiveObject()
        {
            if (_highlightedActiveObject != null)
            {
                _highlightedActiveObject.UnHighlight();
                _highlightedActiveObject = null;
            }
        }

        /// <summary>
        /// Every preview clear also removes the in-place highlight.
        /// </summary>
        public override void ClearPreview()
        {
            base.ClearPreview();
            ClearHighlightedActiveObject();
        }

        protected override void PrepareForPreview()
        {
            // A highlight from an unchanged-formula preview is removed before a real preview is
            // built.
            ClearHighlightedActiveObject();

            var previewer = PreviewManager as PowerPointEditPreviewManager;
            if (previewer != null)
            {
                previewer.Guid = ActiveFormulaGuid;
                // The active formula is parsed again here; the manager receives the field
                // identifier, ticker, raw formula, format and layout of the field being replaced.
                var formula = new ActiveFieldOutputFormula(ActiveFormula);

                if (formula.IdentifierArgument.Type == ReferenceableArgument.ArgumentType.Reference)
                {
                    // don't want to insert "#ref" text if there are references...
                    previewer.PreviousTicker = "$" + formula.IdentifierArgument.Reference;
                }
                else
                {
                    previewer.PreviousTicker = formula.Identifier;
                }

                previewer.PreviousFormula = formula.RawFql;
                previewer.PreviousFormat = formula.FormatString;
                // Any orientation other than Horizontal is passed as "vertical".
                previewer.PreviousLayout = formula.Orientation == OutputFormula.OrientationType.Horizontal
                    ? "horizontal"
                    : "vertical";
            }
        }

        protected override OutputFormula CreateOutputFormula(string input)
        {
            return new ActiveFieldOutputFormula(input);
        }

        public override bool ModifyFormulaImplementation()
        {
            string guid = ActiveFormulaGuid;
            // With no selected field identifier there is nothing to replace, so ModifyFormula
            // skips the reload.
            if (string.IsNullOrEmpty(guid))
            {
                return false;
            }

            return new PowerPointFormulaReplacer(this, guid).Execute();
        }

        protected override void RefreshContext()
        {
            // Forces the context manager to re-read the selection before the reload, so the
            // replaced field's new syntax is picked up.
            ContextManager.ForceContextRefresh();
        }

        public PowerPointEditControlViewModel() {}
    }
}
