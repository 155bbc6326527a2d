/*
 * Loads the formula under the current Office selection into the insert pane's editors, then writes
 * user changes back. FormulaChange runs on the UI side: it filters out unchanged, empty, invalid
 * or disallowed selections, cancels any running load, and starts a background worker.
 * FormulaChangePrep parses and validates the FQL off the UI thread. FormulaChangeMain applies the
 * parsed formula to the identifiers, options and workspace. The _prevSelectionContents field is
 * shared by the change check, the preview check and the reset methods, and decides whether a
 * selection is processed again. Subclasses supply the Office connection, the active formula text,
 * the OutputFormula parser and the write-back.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// Base for edit panes. Subclasses provide ConnectToOffice/DisconnectFromOffice, ActiveFormula,
    /// CreateOutputFormula and ModifyFormulaImplementation, and can hook CustomStatusCheck,
    /// RefreshContext, PrepareForPreview and PreviewUnchangedFormula.
    /// </summary>
    public abstract class EditControlViewModelBase : InsertControlViewModelBase
    {
        /// <summary>
        /// Gates Activate, Deactivate and preview; set to true during setup, and subclasses check
        /// it before reacting to selection changes.
        /// </summary>
        private bool _isEnabled;
        private ICommand _modifyCommand;
        /// <summary>
        /// Last active formula that was processed, compared ordinally in FormulaChange and
        /// case-insensitively in UpdatePreview; the initial text is there so the first real formula
        /// does not match it.
        /// </summary>
        private string _prevSelectionContents = "don't match on first check :)";
        /// <summary>
        /// The running load, replaced under _workerLock; FormulaChangeMain ignores completions from
        /// any worker other than the current one.
        /// </summary>
        private BackgroundWorker _worker;
        private object _workerLock = new object();
        /// <summary>
        /// Identifier and FQL of the loaded formula, set only for equals and active-field modes and
        /// cleared at the start of each new load.
        /// </summary>
        protected string _identifier;
        protected string _fql;

        private const string MessageHaveFormula = "EditableFormula";
        private const string MessageNoFormula = "EditingNotAvailable";

        protected EditControlViewModelBase()
        {
        }

        protected abstract void ConnectToOffice();
        protected abstract void DisconnectFromOffice();
        protected abstract string ActiveFormula { get; }
        protected abstract OutputFormula CreateOutputFormula(string input);

        protected override void SetupOptionsAndViewModels()
        {
            base.SetupOptionsAndViewModels();

            // A reference value change resets the previous-selection text, so the next
            // FormulaChange reloads even if the cell text is unchanged.
            _controller.ReferenceValueChanged += ResetPreview;
            FormulaListViewModel.Filter.DoNotSaveFilters = true;

            // editing formulas only allows one identifier
            if (IdentifierListViewModel != null)
            {
                IdentifierListViewModel.CanSendToExcel = false;
            }

            if (FormulaWorkspaceViewModel != null)
            {
                FormulaWorkspaceViewModel.AllowReset = false;
            }

            // Enabled before connecting so selection events raised during connection are not
            // ignored by subclasses that check IsEnabled.
            IsEnabled = true;

            // open connection to Office
            ConnectToOffice();
            
            // FormulaChange returns early until IsInitialized is true, so the first load of the
            // current selection is deferred to this event.
            InitializationComplete += (o, e) =>
            {
                EditCurrentFormula();
            };
        }

        public bool IsEnabled
        {
            get { return _isEnabled; }
            // Plain setter with no change notification; bindings will not see updates.
            set { _isEnabled = value; }
        }

        public override void Activate()
        {
            // A disabled pane neither activates nor deactivates the base pane.
            if (!IsEnabled) { return; }
            base.Activate();
        }

        public override void Deactivate()
        {
            if (!IsEnabled) { return; }
            base.Deactivate();
        }

        protected EditContextDetector ContextDetector { get; set; }
        protected ContextManagerBase ContextManager { get; set; }

        public void RegisterWithContextManager()
        {
            ConnectToOffice();
        }

        public void UnregisterWithContextManager()
        {
            DisconnectFromOffice();
        }

        public bool IsOfficeMonitorSuspended
        {
            set
            {
                // Silently ignored while no context manager is connected.
                if (ContextManager == null) { return; }
                ContextManager.IsSuspended = value;
            }
        }

        /// <summary>
        /// Drops the Office connection before base disposal so no selection events reach a disposed
        /// view model.
        /// </summary>
        protected override void OnDispose()
        {
            DisconnectFromOffice();
            base.OnDispose();
        }

        public ICommand ModifyCommand
        {
            get { return _modifyCommand ?? (_modifyCommand = new RelayCommand(o => { TPLogger.LogSidebarEvent("ModifyButtonClicked"); ModifyFormula(); })); }
        }

        public override bool PreviewContents
        {
            get { return true; }
        }

        protected override string StartupActionId
        {
            get { return "ShowEditTab"; }
        }

        protected override void UpdateConnectionStatus()
        {
            // A connection status change re-runs the change check without forcing, so an unchanged
            // selection is only reloaded if the previous status was NotConnected.
            FormulaChange(false);
        }

        /// <summary>
        /// forceUpdate skips the unchanged-selection shortcut in FormulaChange and always reloads.
        /// </summary>
        public void EditCurrentFormula(bool forceUpdate = false)
        {
            FormulaChange(forceUpdate);
        }

        private void ClearEverything()
        {
            // Errors are logged rather than thrown so a failed clear does not stop the load that
            // follows.
            try
            {
                using (new HighlightSuspender(this))
                {
                    Status = StatusHandler.StatusValue.Blank;
                    FormulaArgumentsViewModel.ClearFormula();
                    IdentifierListViewModel.ClearIdentifiers();
                    IsDataItemExpanded = false;
                }
                // Called after the suspender is disposed; with status Blank it clears or rebuilds
                // the preview for the emptied editors.
                UpdatePreview();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected void SetPrevSelectionContents(string newPrev)
        {
            _prevSelectionContents = newPrev;
        }

        protected void ResetPreviousSelectionContents()
        {
            // Any later formula will differ from this text, so the next FormulaChange does a full
            // reload.
            _prevSelectionContents = "=xdon't matchx";
        }

        protected void StorePreviousInfo(string identifier, string fql)
        {
            _identifier = identifier;
            _fql = fql;
        }

        protected void ClearPreviousInfo()
        {
            StorePreviousInfo(null, null);
        }

        /// <summary>
        /// Subclasses return true and set statusValue to stop a load before parsing; the base never
        /// stops it.
        /// </summary>
        protected virtual bool CustomStatusCheck(ref StatusHandler.StatusValue statusValue)
        {
            return false;
        }

        private void FormulaChange(bool forceUpdate = false)
        {
            try
            {
                // Offline takes priority over Off: a disconnected pane always shows NotConnected.
                if (!IsInitialized) { return; }

                if (!FdsApi.IsOnline())
                {
                    Status = StatusHandler.StatusValue.NotConnected;
                    return;
                }

                if (Status == StatusHandler.StatusValue.Off) { return; }

                string activeFormula = ActiveFormula ?? "";
                activeFormula = activeFormula.Replace('\u00A0', ' ');

                // Shortcut for reselecting the same non-empty formula. It is skipped when forced,
                // and also when the last status was NotConnected, so reconnecting reloads the
                // formula.
                if (!forceUpdate && Status != StatusHandler.StatusValue.NotConnected && activeFormula.Length > 0 &&
                    String.CompareOrdinal(_prevSelectionContents, activeFormula) == 0)
                {
                    // this is special for live excel, users might enable/disable it mid-selection
                    if (BelreVo.TaskPane.Lib.Globals.ExcelApplication != null)
                    {
                        string error;
                        if (ActiveField.IsActiveCellInActiveFieldArray(out error))
                        {
                            Status = StatusHandler.StatusValue.ActiveField;
                        }
                        else if (error == string.Empty) // only change to no formula if this is neither an active field nor array because we know
                        // we don't want to edit things inside active field arrays.
                        { // but we dont' want to catch "hey your array's too big" messages here
                            Status = StatusHandler.StatusValue.EditingNotAvailable;
                        }
                    }
                    // Returns even when no Excel application is present, leaving the current
                    // editors as they are.
                    return;
                }

                // only one fql update at a time!!
                lock (_workerLock)
                {
                    // stop old updates
                    if (_worker != null)
                    {
                        // Requires WorkerSupportsCancellation, which is set at creation. Nulling
                        // the field makes any late completion of the old worker fail the
                        // ReferenceEquals check in FormulaChangeMain.
                        _worker.CancelAsync();
                        _worker = null;
                    }

                    // Recorded before any early return, so an empty, invalid or restricted formula
                    // is not re-examined until the selection text changes or a reset happens.
                    _prevSelectionContents = activeFormula;
                    ClearPreviousInfo();
                    // The editors are emptied before validation, so every rejected selection
                    // leaves a blank pane.
                    ClearEverything();

                    if (String.IsNullOrEmpty(activeFormula))
                    {
                        Status = StatusHandler.StatusValue.EditingNotAvailable;
                        return;
                    }

                    // check if subclass wants to do anything that would make us return early
                    StatusHandler.StatusValue customStatus = StatusHandler.StatusValue.Uninitialized;
                    if (CustomStatusCheck(ref customStatus))
                    {
                        Status = customStatus;
                        return;
                    }

                    // special-case for hyperlinks & RTP items
                    OutputFormula outputFormula = CreateOutputFormula(activeFormula);
                    if (!outputFormula.IsValid)
                    {
                        Status = StatusHandler.StatusValue.EditingNotAvailable;
                        return;
                    }

                    // check if user is restricted to RTP codes
                    if (_controller.OnlyAllowRtpCodes)
                    {
                        // Upper-cased, so the prefix check is case-insensitive. For example,
                        // "rtp_abc" passes, while "RTP_A+RTP_B" is rejected as compound and
                        // "P_PRICE" is rejected for lacking the prefix.
                        var formula = outputFormula.Fql.ToUpper();
                        if (CheckCompound(formula)
                            || !formula.StartsWith("RTP_"))
                        {
                            Status = StatusHandler.StatusValue.EditingNotAvailable;
                            return;
                        }
                    }

                    // Loading also makes UpdatePreview clear the preview until FormulaChangeMain
                    // sets the final status.
                    IsDataItemExpanded = false;
                    Status = StatusHandler.StatusValue.Loading;
                    _worker = new ContextCheckingBackgroundWorker {WorkerSupportsCancellation = true};
                    _worker.DoWork += FormulaChangePrep;
                    _worker.RunWorkerCompleted += FormulaChangeMain;
                    _worker.RunWorkerAsync(new FormulaChangeArgs {OutputFormula = outputFormula});
                }
            }
            catch (Exception)
            {
                // The status is reset before the exception is rethrown to the caller.
                Status = StatusHandler.StatusValue.EditingNotAvailable;
                throw;
            }
        }

        internal virtual bool CheckCompound(string formula)
        {
            // Matches -, +, * or / only when no closing parenthesis follows before an opening one,
            // which roughly means outside parentheses. In "A(0)-B(0)" the '-' is followed by "B(",
            // so it matches. In "P_PRICE(-1)" the '-' is followed by "1)", so it does not.
            Regex reSymbols = new Regex("[\\-\\+\\*\\/](?![^(]*\\))", RegexOptions.IgnoreCase);

            return reSymbols.Match(formula).Success;
        }

        /// <summary>
        /// Carries the parsed OutputFormula through the worker as its argument and result.
        /// </summary>
        private class FormulaChangeArgs
        {
            public OutputFormula OutputFormula { get; set; }
        }

        /// <summary>
        /// Runs on the worker thread. It parses and validates the FQL and preloads formula
        /// definitions so FormulaChangeMain only has to update the UI.
        /// </summary>
        private void FormulaChangePrep(object sender, DoWorkEventArgs args)
        {
            BackgroundWorker worker = sender as BackgroundWorker;
            FormulaChangeArgs argsObject = args.Argument as FormulaChangeArgs;
            if (worker == null || argsObject == null) { return; }

            // Set to cancelled up front, so every early return below is reported as cancelled;
            // only a full run reaches args.Cancel = false.
            args.Cancel = true;
            bool isScreening = argsObject.OutputFormula.Output == OutputFormula.OutputType.Screening;

            var parser = new FqlCodeParser();
            // Only formulas from the equals output type are parsed as Excel-escaped text.
            parser.IsExcelEscaped = argsObject.OutputFormula.Output == OutputFormula.OutputType.EqualsFds;

            // Parse FQL Codes to check custom
            string formula = argsObject.OutputFormula.Fql;
            if (ScreeningMode.IsPercentCode(formula))
            {
                // Same '%' prefix that FormulaChangeMain adds in screening mode, so parsing sees
                // the code in the form the workspace will get.
                formula = '%' + formula;
            }

            var group = parser.ParseFqlCode(formula);
            // Validation exceptions propagate to FormulaChangeMain as args.Error, which sets
            // EditingNotAvailable.
            FqlCodeBlockValidator.Validate(group.CodeList, isScreening);

            if (worker.CancellationPending) { return; }

            // Prefetch identifier object
            string identifier = argsObject.OutputFormula.Identifier;
            if (!String.IsNullOrEmpty(identifier))
            {
                // The returned company info is discarded; the call is made here, on the worker
                // thread, rather than during the UI update.
                ServiceManager.GetCompanyInfo(new CompanyInfoServiceArgs(identifier, false));
                if (worker.CancellationPending) { return; }
            }

            // When dealing with multiple functions, only the first one(s) is editable
            List<FqlCodeBlock> codeBlocks;

            // If function is screening or padf, parse its children instead
            if (group.SkipOuterWrapperFunction(FormulaWorkspaceViewModel.SkipOnEditCodes))
            {
                // When the outer wrapper is skipped, its child list is used directly, and the
                // removals below change that list in place.
                codeBlocks = group.CodeTree[0].Children;
            }
            else
            {
                codeBlocks = group.CodeTree;
            }

            // remove any codes that aren't FQL codes
            for (int i = 0; i < codeBlocks.Count; i++)
            {
                if (!codeBlocks[i].IsFqlCode)
                {
                    // Decrementing i keeps the index on the element that shifted into the removed
                    // slot. For example, with [text, A, B], removing at 0 sets i to -1, and the
                    // loop increment then checks A at index 0.
                    codeBlocks.RemoveAt(i--);
                }
            }

            // Gets rid of any extra non-fundamental codes that can't be in multi-block mode
            FqlCodeBlockValidator.LimitCodesForMultiSelection(codeBlocks, isScreening);

            // Fetch formula objects for each block
            bool usesCustomFormula = false;
            foreach (var fqlCode in codeBlocks)
            {
                // Each block is parsed in turn, with cancellation checked between the slower
                // factory calls. The custom flag only drives the usage log below.
                if (FormulaFactory.GetFormula(fqlCode.Name, isScreening, true).IsCustom)
                {
                    usesCustomFormula = true;
                }
                if (worker.CancellationPending) { return; }
                FormulaFactory.ParseFormula(fqlCode.FullText, isScreening);
                if (worker.CancellationPending) { return; }
            }

            if (usesCustomFormula)
            {
                TPLogger.LogSidebarEvent("EditLoadsCustomFormula");
            }

            args.Cancel = false;
            args.Result = argsObject;
        }

        /// <summary>
        /// Applies a finished load. Error, cancellation and stale-worker results are filtered
        /// first. The final status starts as EditingNotAvailable and is always written in finally,
        /// so any early return or exception leaves editing unavailable.
        /// </summary>
        private void FormulaChangeMain(object sender, RunWorkerCompletedEventArgs args)
        {
            // if there's an error, set formula to empty
            if (args.Error != null)
            {
                TPLogger.Error("Error preparing formula for edit", args.Error);
                Status = StatusHandler.StatusValue.EditingNotAvailable;
                return;
            }

            // Cancelled is checked before Result is read, because Result cannot be read on a
            // cancelled run. A completion from a worker that was replaced is dropped.
            if (args.Cancelled || !ReferenceEquals(sender, _worker))
            {
                TPLogger.Info("Editing canceled");
                return;
            }

            StatusHandler.StatusValue statusValue = StatusHandler.StatusValue.EditingNotAvailable;
            try
            {
                var argsObject = args.Result as FormulaChangeArgs;
                if (argsObject == null) { return; }

                var outputFormula = argsObject.OutputFormula;

                if (outputFormula == null) { return; }
                using (new HighlightSuspender(this))
                {
                    // handle identifiers
                    if (outputFormula.Output == OutputFormula.OutputType.EqualsFds)
                    {
                        // Equals and active-field outputs replace the identifier list with the
                        // formula's own identifier, using the full argument expression when one
                        // was parsed.
                        IdentifierListViewModel.ClearIdentifiers();

                        var identifierStr = outputFormula.IdentifierArgument == null
                            ? outputFormula.Identifier
                            : outputFormula.IdentifierArgument.FullArgumentExpression;
                        IdentifierListViewModel.AddIdentifier(identifierStr);
                        Options.FormulaMode = ModeType.EqualsFDS;
                    }
                    else if (outputFormula.Output == OutputFormula.OutputType.CaretEquals)
                    {
                        Options.FormulaMode = ModeType.CaretFDS;
                    }
                    else if (outputFormula.Output == OutputFormula.OutputType.Screening)
                    {
                        Options.FormulaMode = ModeType.Screening;
                    }
                    else if (outputFormula.Output == OutputFormula.OutputType.ActiveField)
                    {
                        IdentifierListViewModel.ClearIdentifiers();
                        var identifierStr = outputFormula.IdentifierArgument == null
                           ? outputFormula.Identifier
                           : outputFormula.IdentifierArgument.FullArgumentExpression;
                        IdentifierListViewModel.AddIdentifier(identifierStr);
                        Options.FormulaMode = ModeType.CaretFDS;
                    }
                    else
                    {
                        // Caught below, so an unrecognized output type ends with
                        // EditingNotAvailable.
                        throw new Exception("Unknown output type found");
                    }

                    // handle options
                    Options.Orientation = outputFormula.Orientation;
                    // Dates, company names and item descriptions are always off when loading a
                    // formula for editing, regardless of the previous option state.
                    Options.OutputDates = false;
                    Options.OutputCompanyNames = false;
                    Options.OutputItemDescriptions = false;
                    Options.NaType = outputFormula.NaValue;
                    Options.CustomNaString = outputFormula.NaCustomString;
                    Options.FormatString = outputFormula.FormatString;
                    Options.TextAfterFormula = outputFormula.TextAfterFormula;

                    // refresh options
                    FormulaListViewModel.RefreshOptions();
                    FormulaWorkspaceViewModel.RefreshOptions();

                    // handle formula
                    string fullFqlFromActive = "";
                    if (Options.Mode is EqFdsMode)
                    {
                        string rawFql = outputFormula.RawFql;
                        if (!rawFql.Contains("\""))
                        {
                            // shouldn't happen
                            return;
                        }
                        // Drops the first and last characters. For example, a RawFql of
                        // "P_PRICE(0)" in quotes becomes P_PRICE(0). Only the presence of a quote
                        // is checked beforehand.
                        fullFqlFromActive = rawFql.Substring(1, rawFql.Length - 2);
                        StorePreviousInfo(outputFormula.Identifier, outputFormula.Fql);
                    }
                    else if (Options.Mode is ScreeningMode)
                    {
                        fullFqlFromActive = outputFormula.Fql;
                        if (ScreeningMode.IsPercentCode(fullFqlFromActive))
                        {
                            fullFqlFromActive = '%' + fullFqlFromActive;
                        }
                    }
                    else if (Options.Mode is DataDownloadingMode)
                    {
                        fullFqlFromActive = outputFormula.Fql;
                    }
                    else if (Options.Mode is PowerPointActiveFieldMode
                             || Options.Mode is WordActiveFieldMode)
                    {
                        fullFqlFromActive = outputFormula.RawFql;
                        StorePreviousInfo(outputFormula.Identifier, outputFormula.Fql);
                    }

                    IsDataItemExpanded = false;
                    FormulaWorkspaceViewModel.Reset(fullFqlFromActive);
                    FormulaWorkspaceViewModel.RefreshOptions();

                    // Normal is written after references have been updated.
                    statusValue = StatusHandler.StatusValue.Normal;
                    // update references
                    UpdateReferences();
                }

                // The status and preview are applied right away only for an active pane; otherwise
                // only the finally block sets the status.
                if (Active)
                {
                    Status = statusValue;
                    UpdatePreview();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            finally
            {
                // this can also throw an error
                try { Status = statusValue; } catch { }
            }
        }

        protected virtual void RefreshContext()
        {
        }

        /// <summary>
        /// Writes the edited formula back. On success it reloads the changed selection with a
        /// forced update.
        /// </summary>
        public virtual void ModifyFormula()
        {
            try
            {
                if (IdentifierListViewModel.HasTooManyIdentifiers)
                {
                    FdsMessageBox.Show(IdentifierListViewModel.UserIdentifierLimitWarningString);
                    return;
                }

                ClearPreview();
                // Subclasses return false when there is nothing to write to; then no reload
                // happens.
                if (ModifyFormulaImplementation())
                {
                    Status = StatusHandler.StatusValue.Loading;
                    RefreshContext();
                    EditCurrentFormula(true);
                }
                

                // Runs whether or not the write succeeded, so the next selection check always does
                // a full reload.
                ResetPreviousSelectionContents();
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error modifying a formula: ", ex);
            }
        }

        protected override void InsertFormula()
        {
            ModifyFormula();
        }

        public abstract bool ModifyFormulaImplementation();

        public override bool ShouldSkipPreview
        {
            get { return !IsEnabled || base.ShouldSkipPreview; }
        }

        protected virtual void PreviewUnchangedFormula() {}
        protected virtual void PrepareForPreview() {}

        public override void UpdatePreview()
        {
            if (!Active || Status == StatusHandler.StatusValue.Loading)
            {
                ClearPreview();
                return;
            }

            // Zero or one identifier counts as a single item.
            bool oneItemSelected = IdentifierListViewModel.Identifiers.Count <= 1;

            // check if displayed formula has changed (can happen if there was an existing formula with no identifiers selected)
            bool sameFormula = FormulaWorkspaceViewModel.FullOutput != null && FormulaWorkspaceViewModel.FullOutput.Count == 1 &&
                               string.Equals(_prevSelectionContents, FormulaWorkspaceViewModel.FullOutput[0], StringComparison.OrdinalIgnoreCase);

            // if no identifiers changes, preview should stay the same
            if (oneItemSelected && sameFormula && !PreviewManager.hasDisplayIssue(this))
            {
                TPLogger.Debug("no ID/formula changes or display issues");
                ClearPreview();
                PreviewUnchangedFormula();
                return;
            }

            // Gives subclasses a chance to configure the preview manager before the base preview
            // runs.
            PrepareForPreview();
            base.UpdatePreview();
        }

        private void ResetPreview(object sender, EventArgs e)
        {
            ResetPreviousSelectionContents();
        }

        protected override void SetUpFormulaLoadTiming()
        {
            // The handler removes itself once the workspace has output, so the load timing is
            // recorded for the first formula that appears.
            FormulaWorkspaceViewModel.FormulaSelected += OnFirstFormulaLoadCompleted;
        }

        private void OnFirstFormulaLoadCompleted(object sender, object e)
        {
            try
            {
                var vm = sender as FormulaWorkspaceViewModel;
                if (vm != null)
                {
                    // Selections that produce no output keep the handler attached and do not
                    // complete the timing.
                    if (!vm.ContainsOutput) { return; }
                    vm.FormulaSelected -= OnFirstFormulaLoadCompleted;
                }

                TimedFormulaLoadCompleted();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override void TimedFormulaLoadCompleted()
        {
            string message = "";
            // Only Normal, EditingNotAvailable and NotConnected change the startup message; for
            // any other status the existing message is kept. The base completion runs in every
            // case.
            switch (Status)
            {
                case StatusHandler.StatusValue.Normal:
                    message = Usage.GetStartupMessage(StartupActionId, MessageHaveFormula);
                    AddFormulaInfoToTimingMessage();
                    break;
                case StatusHandler.StatusValue.EditingNotAvailable:
                    message = Usage.GetStartupMessage(StartupActionId, MessageNoFormula);
                    break;
                case StatusHandler.StatusValue.NotConnected:
                    message = Usage.GetStartupMessage(StartupActionId, "NoBelreVoConnection");
                    break;
            }
            if (!String.IsNullOrEmpty(message))
            {
                TimedEvents.ChangeMessage(StartupActionId, message);
            }
            base.TimedFormulaLoadCompleted();
        }

        private void AddFormulaInfoToTimingMessage()
        {
            try
            {
                if (FormulaWorkspaceViewModel == null) { return; }
                // A missing or empty output list or mode is recorded as an empty string rather
                // than skipped.
                string fql = FormulaWorkspaceViewModel.FullOutput == null || FormulaWorkspaceViewModel.FullOutput.Count == 0
                    ? ""
                    : FormulaWorkspaceViewModel.FullOutput[0];
                TimedEvents.AddParameter(StartupActionId, "Formula", fql);
                string mode = FormulaWorkspaceViewModel.Mode == null
                    ? ""
                    : FormulaWorkspaceViewModel.Mode.UsageName;
                TimedEvents.AddParameter(StartupActionId, "Mode", mode);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
