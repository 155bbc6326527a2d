using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using static BelreVo.TaskPane.FuelService.Models.Formula;
using ReferenceManagerWrapper = BelreVo.Utilities.Office.ReferenceManagerWrapper;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// The formula workspace of the insert and edit panes. The formula text lives in the editor
    /// (IMultiFormulaTextEditor, one text a formula when several are edited); each FQL code of it
    /// stands for a FormulaInstanceViewModel, kept by its output in a FormulaInstanceCache.
    /// Selecting codes in the text loads their formulas (FormulaSelected), changing a formula's
    /// arguments rewrites its code in the text (FormulaOutputChanged), a formula picked in the
    /// list or a wrapper function replaces the selected code, and the mode with the identifier and
    /// options gives the text around the FQL (for example =FDS("AAPL","...")).
    /// </summary>
    public class FormulaWorkspaceViewModel : ViewModelBase, IFormulaProvider
    {
        /// <summary>The code that stands where a formula is still to be chosen.</summary>
        public const string PlaceholderCode = "Select Formula";

        private readonly OptionsViewModel _options;
        private readonly FormulaInstanceCache _formulaInstanceCache = new FormulaInstanceCache();
        private IMultiFormulaTextEditor _formulaTextEditor;
        private List<string> _pendingFullTexts;
        private ICommand _deleteFormulasCommand;

        public FormulaWorkspaceViewModel(OptionsViewModel options, InsertState insertState)
        {
            _options = options;
            InsertState = insertState;
            AllowReset = true;
            SkipOnEditCodes = new List<string>();
            CurrentFormulas = new FormulaInstanceSelection();
            WrapperFunction = new WrapperFunctionViewModel();
            WrapperFunction.WrapperFunctionSelected += OnWrapperFunctionSelected;
        }

        #region Events
        public event EventHandler FormulaLoading;
        public event EventHandler FormulaLoadingCanceled;
        public event EventHandler<FormulaInstanceSelectionEventArgs> FormulaSelected;
        public event EventHandler SelectionCleared;
        public event EventHandler FormulaOutputChanged;
        public event EventHandler FullOutputChanged;
        public event EventHandler ArgFormulaSelected;
        public event EventHandler OperatorAdded;
        public event EventHandler SelectFormulaTextSelected;
        public event EventHandler SelectFormulaTextInFqlOutput;
        public event EventHandler DeleteFormulasClicked;
        #endregion

        #region Properties
        public OptionsViewModel Options => _options;

        public ModeBase Mode => _options.Mode;

        public InsertState InsertState { get; set; }

        /// <summary>The first identifier of the list, which the text around the FQL names.</summary>
        public string Identifier { get; set; }

        /// <summary>Wrapper codes (screening and the like) whose inner codes are edited instead.</summary>
        public List<string> SkipOnEditCodes { get; set; }

        /// <summary>False while a formula of the document is edited: outputs do not clear the workspace.</summary>
        public bool AllowReset { get; set; }

        public bool FqlSupportsCustomFormulas { get; set; }
        public string FormulaBuilderSyvarelUrl { get; set; }
        public bool ShowQuickReportSaveOptions { get; set; }
        public Func<Dictionary<string, string>> GetExternalArgumentsMap { get; set; }
        public bool ShouldRetainCustomFormulaDefinitionOnSave { get; set; }
        public string CustomFormulaWarningMessage { get; set; }
        public string PoundArgumentsWarningMessage { get; set; }
        public bool IsSavingCustomFqlCodesDisabled { get; set; }
        public string CustomFormulaName { get; set; }
        public string CustomFormulaDescription { get; set; }

        /// <summary>The wrapper functions offered around the selected code.</summary>
        public WrapperFunctionViewModel WrapperFunction { get; }

        /// <summary>The formulas of the codes selected in the text.</summary>
        public FormulaInstanceSelection CurrentFormulas { get; }

        public bool IsMultiDataItem => CurrentFormulas.Count > 1;

        public IMultiFormulaTextEditor FormulaTextEditor
        {
            get { return _formulaTextEditor; }
            set
            {
                if (_formulaTextEditor != null)
                {
                    _formulaTextEditor.SelectionChanged -= OnEditorSelectionChanged;
                    _formulaTextEditor.OutputChanged -= OnEditorOutputChanged;
                }

                _formulaTextEditor = value;
                if (_formulaTextEditor == null)
                {
                    return;
                }

                _formulaTextEditor.SelectionChanged += OnEditorSelectionChanged;
                _formulaTextEditor.OutputChanged += OnEditorOutputChanged;
                RefreshOptions();
                if (_pendingFullTexts != null)
                {
                    Reset(_pendingFullTexts);
                }
                else
                {
                    ResetToPlaceholder();
                }
            }
        }

        /// <summary>Each formula's whole text, FQL with the text around it.</summary>
        public List<string> FullOutput => _formulaTextEditor?.FullTexts ?? _pendingFullTexts ?? new List<string>();

        /// <summary>Each formula's FQL.</summary>
        public List<string> FqlOutput => _formulaTextEditor?.FqlTexts ?? new List<string>();

        /// <summary>Every code of the texts, in text order.</summary>
        public List<FqlCodeBlock> CodeList => _formulaTextEditor?.AllCodes ?? new List<FqlCodeBlock>();

        public bool ContainsOutput => FqlOutput.Any(fql => !string.IsNullOrWhiteSpace(fql));

        public bool ContainsSingleCode => _formulaTextEditor != null && _formulaTextEditor.IsSingleCode;

        public bool IsValid => _formulaTextEditor != null && _formulaTextEditor.IsValid && _formulaTextEditor.IsValidFql;

        public bool OutputContainsSelectFormula =>
            FqlOutput.Any(fql => fql != null && fql.IndexOf(PlaceholderCode, StringComparison.OrdinalIgnoreCase) >= 0);

        public ICommand DeleteFormulasCommand =>
            _deleteFormulasCommand ?? (_deleteFormulasCommand = new RelayCommand(o => DeleteFormulasClicked?.Invoke(this, EventArgs.Empty)));
        #endregion

        #region Output
        /// <summary>Whether a formula of the text needs a symbol (is not NoSymbol).</summary>
        public bool RequiresIdentifiers()
        {
            return GetUsedCodes().Any(code =>
            {
                Formula formula = FormulaFactory.GetFormula(code, Mode.IsScreening, false);
                return formula == null || !formula.NoSymbol;
            });
        }

        /// <summary>The names of the formula service's codes in the text, each once.</summary>
        public List<string> GetUsedCodes()
        {
            return CodeList.Where(code => code.IsFqlCode && code.Name != PlaceholderCode)
                           .Select(code => code.Name)
                           .Distinct(StringComparer.OrdinalIgnoreCase)
                           .ToList();
        }

        /// <summary>The arguments of the formula loaded for a code's text; false when none is.</summary>
        public bool GetArguments(string output, ref List<ArgumentInstanceViewModel> arguments, ref List<ArgumentInstanceViewModel> displayArguments)
        {
            FormulaInstanceViewModel formula = _formulaInstanceCache.GetFormula(output);
            if (formula == null)
            {
                return false;
            }

            arguments = formula.OutputArguments.ToList();
            displayArguments = formula.DisplayOnlyArguments.ToList();
            return true;
        }

        /// <summary>
        /// Gives the editor the mode's parsing and escaping, and the text around the FQL for the
        /// identifier and options.
        /// </summary>
        public void RefreshOptions()
        {
            WrapperFunction.InsertMode = Mode.FormulaListMode;
            _formulaInstanceCache.UpdateMode(Mode);
            if (_formulaTextEditor == null)
            {
                return;
            }

            _formulaTextEditor.Parser = Mode;
            _formulaTextEditor.IsScreening = Mode.IsScreening;
            _formulaTextEditor.IsExcelEscaped = Mode.IsExcelEscaped;
            Mode.GetPrefixAndSuffix(_options, Identifier ?? "", FqlOutput.FirstOrDefault() ?? "", out string prefix, out string suffix);
            _formulaTextEditor.SetPrefixSuffix(prefix, suffix);
        }
        #endregion

        #region Text
        /// <summary>Empties the workspace to one placeholder code, selected to be replaced.</summary>
        public void ResetToPlaceholder()
        {
            if (!AllowReset || _formulaTextEditor == null)
            {
                return;
            }

            _pendingFullTexts = null;
            _formulaInstanceCache.Clear();
            _formulaTextEditor.Reset(1);
            _formulaTextEditor.SetFqlCode(PlaceholderCode);
            _formulaTextEditor.ResetUndoStack();
            _formulaTextEditor.SelectDefaultCode(SkipOnEditCodes);
            FullOutputChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Puts one whole formula (a cell's, when it is edited) into the workspace.</summary>
        public void Reset(string fullText)
        {
            Reset(new List<string> { fullText ?? "" });
        }

        /// <summary>Puts whole formulas into the workspace, one text each.</summary>
        public void Reset(List<string> fullTexts)
        {
            if (_formulaTextEditor == null)
            {
                _pendingFullTexts = fullTexts;
                return;
            }

            _pendingFullTexts = null;
            _formulaInstanceCache.Clear();
            _formulaTextEditor.Reset(fullTexts.Count);
            _formulaTextEditor.SetText(fullTexts);
            _formulaTextEditor.ResetUndoStack();
            _formulaTextEditor.SelectDefaultCode(SkipOnEditCodes);
            FullOutputChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Puts the placeholder where the selected codes are.</summary>
        public void ChangeSelectedFormulaToPlaceholder()
        {
            if (_formulaTextEditor == null || CurrentFormulas.Count == 0)
            {
                return;
            }

            _formulaTextEditor.ReplaceSelectedText(PlaceholderCode);
            SetCurrentFormulas(null);
            SelectionCleared?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Puts a formula picked in the list where the selected code is.</summary>
        public void ReplaceSelectionWith(FormulaInstanceViewModel formulaInstanceViewModel)
        {
            if (_formulaTextEditor == null || formulaInstanceViewModel == null)
            {
                return;
            }

            _formulaInstanceCache.AddFormula(formulaInstanceViewModel);
            SetCurrentFormulas(new List<FormulaInstanceViewModel> { formulaInstanceViewModel });
            _formulaTextEditor.ReplaceSelectedText(formulaInstanceViewModel.FqlOutput);
            FormulaSelected?.Invoke(this, new FormulaInstanceSelectionEventArgs(CurrentFormulas));
        }

        /// <summary>Puts a text (a custom formula's definition) where the selected code is.</summary>
        public void ReplaceSelectionWith(string text)
        {
            _formulaTextEditor?.ReplaceSelectedText(text);
        }

        /// <summary>
        /// Puts several formulas picked in the list, one data item each, in place of the FQL, and
        /// selects them all.
        /// </summary>
        public void ReplaceEverythingWith(List<FormulaInstanceViewModel> formulaInstanceViewModels)
        {
            if (_formulaTextEditor == null || formulaInstanceViewModels == null)
            {
                return;
            }

            foreach (var formula in formulaInstanceViewModels)
            {
                _formulaInstanceCache.AddFormula(formula);
            }
            SetCurrentFormulas(formulaInstanceViewModels);
            _formulaTextEditor.SetFqlCode(string.Join(",", formulaInstanceViewModels.Select(formula => formula.FqlOutput)));
            FormulaSelected?.Invoke(this, new FormulaInstanceSelectionEventArgs(CurrentFormulas));
        }

        /// <summary>The categories of wrapper functions offered, for formulas and for screening.</summary>
        public void SetWrapperCategories(List<string> wrapperCategories, List<string> screeningWrapperCategories)
        {
            WrapperFunction.SetWrapperCategories(wrapperCategories ?? new List<string>(), screeningWrapperCategories);
        }

        public void AddOperator(string op)
        {
            _formulaTextEditor?.AppendOperator(op);
            OperatorAdded?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Selects the code that an argument of the current formula holds.</summary>
        public void SelectArgumentFunction(ArgumentInstanceViewModel argumentInstanceViewModel)
        {
            FqlCodeBlock code = CodeList.FirstOrDefault(block => block.FullText == argumentInstanceViewModel.CurrentOutput);
            if (code == null)
            {
                return;
            }

            _formulaTextEditor.SelectFqlCode(code);
            ArgFormulaSelected?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Selects a value of a variable argument in the current formula's code.</summary>
        public void SelectVariableArgFunction(ArgumentInstanceViewModel argumentInstanceViewModel, string value)
        {
            FormulaInstanceViewModel formula = CurrentFormulas.GetSingleFormla();
            FqlCodeBlock code = formula == null ? null : CodeList.FirstOrDefault(block => block.FullText == formula.FqlOutput);
            if (code == null)
            {
                return;
            }

            _formulaTextEditor.SelectFqlCodeText(code, value);
            ArgFormulaSelected?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Whether the selected code is part of a larger expression: inside another code's
        /// parentheses, or beside other codes.
        /// </summary>
        public bool IsEditingWithinCompoundCode()
        {
            if (_formulaTextEditor == null)
            {
                return false;
            }

            List<FqlCodeGroup> contents = _formulaTextEditor.AllContents;
            if (contents.Sum(group => group.CodeTree.Count) > 1)
            {
                return true;
            }

            return _formulaTextEditor.AllSelection.Any(code => !contents.Any(group => group.CodeTree.Contains(code)));
        }
        #endregion

        #region References
        /// <summary>
        /// The arguments keep the values their references had (ArgumentInstanceViewModel.
        /// ReferenceValue), which UpdateReferences compares with the document's.
        /// </summary>
        public void StoreReferences()
        {
        }

        /// <summary>Reads the references' values again; the formulas whose values changed are output anew.</summary>
        public void UpdateReferences()
        {
            _formulaInstanceCache.UpdateReferences();
        }

        /// <summary>Renamed references: the formulas' arguments and the text take the new names.</summary>
        public void ReplaceReferences(ReferenceManagerWrapper.ReferenceUpdateInformation updateInformation)
        {
            if (updateInformation == null)
            {
                return;
            }

            var renames = updateInformation.Updates
                .Where(update => update.ReferenceAction == ReferenceManagerWrapper.ReferenceUpdate.UpdateTypes.Modify && update.OldReference != null)
                .Select(update => Tuple.Create(update.OldReference.Name, update.Reference.Name))
                .ToList();
            if (renames.Count == 0)
            {
                return;
            }

            _formulaInstanceCache.ReplaceReferences(renames);
            _formulaTextEditor?.ReplaceText(renames);
        }
        #endregion

        #region Editor events
        /// <summary>
        /// Loads the formulas of the selected codes: from the cache by their text, else from the
        /// formula service with the arguments the text gives.
        /// </summary>
        private void OnEditorSelectionChanged(object sender, FqlCodeSelectEventArgs e)
        {
            try
            {
                List<FqlCodeBlock> codes = e.Selection.FqlCodeBlocks.Where(code => code.HasName).ToList();
                if (codes.Count == 1 && codes[0].FullText == PlaceholderCode)
                {
                    SetCurrentFormulas(null);
                    SelectionCleared?.Invoke(this, EventArgs.Empty);
                    SelectFormulaTextSelected?.Invoke(this, EventArgs.Empty);
                    return;
                }

                codes = codes.Where(code => code.IsFqlCode).ToList();
                if (codes.Count == 0)
                {
                    SetCurrentFormulas(null);
                    SelectionCleared?.Invoke(this, EventArgs.Empty);
                    return;
                }

                FormulaLoading?.Invoke(this, EventArgs.Empty);
                var formulas = new List<FormulaInstanceViewModel>();
                foreach (FqlCodeBlock code in codes)
                {
                    FormulaInstanceViewModel formula = _formulaInstanceCache.GetFormula(code.FullText) ?? LoadFormula(code);
                    if (formula == null)
                    {
                        FormulaLoadingCanceled?.Invoke(this, EventArgs.Empty);
                        return;
                    }
                    formulas.Add(formula);
                }

                if (CurrentFormulas.CompareSet(formulas))
                {
                    FormulaLoadingCanceled?.Invoke(this, EventArgs.Empty);
                    return;
                }

                SetCurrentFormulas(formulas);
                FormulaSelected?.Invoke(this, new FormulaInstanceSelectionEventArgs(CurrentFormulas));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                FormulaLoadingCanceled?.Invoke(this, EventArgs.Empty);
            }
        }

        private FormulaInstanceViewModel LoadFormula(FqlCodeBlock code)
        {
            Formula formula = FormulaFactory.GetFormula(code.Name, Mode.IsScreening, true);
            if (formula == null)
            {
                return null;
            }

            FormulaInstanceViewModel instance = FormulaInstanceFactory.CreateFormula(new FormulaDefinitionViewModel(formula), Mode, InsertState.ArgumentValueCache, "");
            FormulaInstanceSetup.PopulateArguments(instance, new FqlFormula(code.FullText, code.FullText, Mode.IsScreening));
            _formulaInstanceCache.AddFormula(instance);
            return instance;
        }

        private void OnEditorOutputChanged(object sender, EventArgs e)
        {
            FullOutputChanged?.Invoke(this, EventArgs.Empty);
            if (OutputContainsSelectFormula)
            {
                SelectFormulaTextInFqlOutput?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>A selected formula's arguments changed: its code in the text follows.</summary>
        private void OnFormulaOutputChanged(object sender, EventArgs e)
        {
            int index = CurrentFormulas.ToList().IndexOf(sender as FormulaInstanceViewModel);
            if (index < 0 || _formulaTextEditor == null)
            {
                return;
            }

            _formulaTextEditor.ReplaceSelectedFormulas(index, ((FormulaInstanceViewModel)sender).FqlOutput);
            FormulaOutputChanged?.Invoke(this, EventArgs.Empty);
        }

        private void SetCurrentFormulas(List<FormulaInstanceViewModel> formulas)
        {
            CurrentFormulas.CleanupOutputChangedEvents(OnFormulaOutputChanged);
            CurrentFormulas.SetList(formulas);
            CurrentFormulas.SetupOutputChangedEvents(OnFormulaOutputChanged);
        }

        /// <summary>Wraps the selected code in the chosen function, with the shortcut's arguments.</summary>
        private void OnWrapperFunctionSelected(object sender, WrapperFunctionViewModel.WrapperFunctionSelectedEventArgs e)
        {
            if (_formulaTextEditor == null || CurrentFormulas.Count == 0)
            {
                return;
            }

            string wrapped = e.FormulaDefinitionViewModel.Name + "(" + string.Join(",", CurrentFormulas.Select(formula => formula.FqlOutput)) + ")";
            _formulaTextEditor.PrepareForWrap();
            _formulaTextEditor.ReplaceSelectedText(wrapped);
            FqlCodeBlock wrapper = CodeList.FirstOrDefault(code => code.FullText == wrapped);
            if (wrapper != null)
            {
                // Selecting the wrapper loads its formula, which then takes the shortcut's arguments.
                _formulaTextEditor.SelectFqlCode(wrapper);
                CurrentFormulas.GetSingleFormla()?.ApplyShortcut(e.Shortcut);
            }
        }
        #endregion

        protected override void OnDispose()
        {
            FormulaTextEditor = null;
            SetCurrentFormulas(null);
            _formulaInstanceCache.Clear();
            WrapperFunction.WrapperFunctionSelected -= OnWrapperFunctionSelected;
            base.OnDispose();
        }
    }
}
