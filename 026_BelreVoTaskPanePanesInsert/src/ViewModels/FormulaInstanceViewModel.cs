/*
 * Builds a formula's text from its definition's arguments. The constructor loads the definition
 * and creates one argument view model per definition argument. It orders them into display and
 * output lists, wires their change events, and pushes master values to slave arguments. It may
 * also swap arguments for ones returned by a refresh service call. When an argument's
 * CurrentOutput or IsVisible changes, ProcessOutput rebuilds FqlOutput from the output arguments,
 * and OutputChanged is raised only when the text differs. _suspendOutputChange and _topChanger
 * hold off that rebuild while setup, default resets or one argument's cascading change are still
 * in progress.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Collections.ObjectModel;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using static BelreVo.TaskPane.FuelService.Models.Formula;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaInstanceViewModel : ViewModelBase, IArgumentContainer, IDisposable
    {
        /// <summary>
        /// With the Conditional attribute, calls to this method are compiled only when the
        /// DEBUG_ARGS symbol is defined; otherwise the call sites are removed.
        /// </summary>
        [Conditional("DEBUG_ARGS")]
        void PrintArgumentDebugInfo(string message)
        {
            TPLogger.Info(message);
        }

        /// <summary>
        /// Builds a new one-element list holding the definition's name on every get.
        /// </summary>
        public List<string> Names
        {
            get { return new List<string> { Definition.Name }; }
        }

        /// <summary>
        /// Rebuilt on every get: keeps, in display order, each display argument whose definition ID
        /// matches no output argument's ID.
        /// </summary>
        public List<ArgumentInstanceViewModel> DisplayOnlyArguments
        {
            get
            {
                var displayOnles = new List<ArgumentInstanceViewModel>();
                foreach (var displayArg in DisplayArguments)
                {
                    bool found = false;
                    foreach (var outputArg in OutputArguments)
                    {
                        if (outputArg.Definition.ID == displayArg.Definition.ID)
                        {
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                    {
                        displayOnles.Add(displayArg);
                    }
                }
                return displayOnles;
            }
        }

        public FormulaDefinitionViewModel Definition { get; private set; }

        private bool _isEditable;
        private bool _isHidden;

        /// <summary>
        /// Holds every argument instance keyed by ID, including ones in neither DisplayArguments
        /// nor OutputArguments; ReplaceArgument can re-key an entry.
        /// </summary>
        Dictionary<string, ArgumentInstanceViewModel> Arguments;

        /// <summary>
        /// Cache and mode are handed to every argument instance this class creates.
        /// </summary>
        private ArgumentValueCache _argumentValueCache;
        private ModeBase _mode;

        public bool IsEditable
        {
            get
            {
                return _isEditable;
            }
            set
            {
                _isEditable = value;
                OnPropertyChanged("IsEditable");
            }
        }

        /// <summary>
        /// Always false.
        /// </summary>
        public bool DisposeWhenDone
        {
            get
            {
                return false;
            }
        }

        public bool IsHidden
        {
            get
            {
                return _isHidden;
            }
            set
            {
                _isHidden = value;
                OnPropertyChanged("IsHidden");
            }
        }

        public string Attribute { get; set; }

        /// <summary>
        /// While true, OnArgumentPropertyChanged skips rebuilding the output; _topChanger is the
        /// argument whose change set it, and only that argument's completion clears it.
        /// </summary>
        bool _suspendOutputChange;
        ArgumentInstanceViewModel _topChanger;

        /// <summary>
        /// Read from the current mode, so UpdateMode changes how Escape treats quotes.
        /// </summary>
        private bool IsExcelEscaped
        {
            get
            {
                return _mode.IsExcelEscaped;
            }
        }

        /// <summary>
        /// Output is suspended while arguments are built and slaves fed, then built once at the
        /// end. On an exception the error is logged, Arguments is made non-null if needed and
        /// suspension is lifted, but no output rebuild or OutputChanged follows.
        /// </summary>
        internal FormulaInstanceViewModel(FormulaDefinitionViewModel definition, ArgumentValueCache argumentValueCache, ModeBase mode)
        {
            _argumentValueCache = argumentValueCache;
            Definition = definition;
            _mode = mode;
            try
            {
                Definition.Load();
                // Suspended so argument events raised during setup don't rebuild the output once
                // per argument.
                _suspendOutputChange = true;
                IsEditable = true;
                Arguments = new Dictionary<string, ArgumentInstanceViewModel>();
                if (Definition.Arguments != null)
                {
                    SetupArguments();
                    UpdateAllSlaves();
                }
                _suspendOutputChange = false;
                OnOutputChanged();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                // Arguments is still null if Definition.Load threw, and later members index it
                // without checks.
                if (Arguments == null) { Arguments = new Dictionary<string, ArgumentInstanceViewModel>(); }
                _suspendOutputChange = false;
            }
        }

        ArgumentInstanceViewModel NewArgumentInstance(string formulaName, bool isScreening, Argument argument)
        {
            return new ArgumentInstanceViewModel(formulaName, isScreening, argument, _argumentValueCache, _mode);
        }

        /// <summary>
        /// Clears the three collections, creates one instance per definition argument, then fills
        /// DisplayArguments in DisplayOrder and OutputArguments in OutputOrder. Order IDs with no
        /// matching argument are skipped without notice, so the same instance can sit in both
        /// lists.
        /// </summary>
        void SetupArguments()
        {
            Arguments.Clear();
            DisplayArguments.Clear();
            OutputArguments.Clear();
            foreach (var arg in Definition.Arguments.Values)
            {
                // Dictionary.Add throws on a duplicate ID; in the constructor that lands in its
                // catch.
                Arguments.Add(arg.ID, NewArgumentInstance(Definition.Name, Definition.IsScreening, arg));
            }
            var badArgOrders = new List<string>();
            if (Definition.DisplayOrder != null)
            {
                foreach (var argId in Definition.DisplayOrder)
                {
                    if (Arguments.ContainsKey(argId))
                    {
                        // Unknown arguments stay out of the display list unless the user is a
                        // standalone Office user; they are collected only for the single error log
                        // below.
                        if (Arguments[argId].Definition.IsUnknown && !StandaloneUtilities.IsStandaloneOfficeUser())
                        {
                            badArgOrders.Add(argId);
                        }
                        else
                        {
                            DisplayArguments.Add(Arguments[argId]);
                        }
                    }
                }
            }

            if (badArgOrders.Count > 0)
            {
                FuelServiceLogger.Error("Unknown arguments found for formula " + Definition.Name);
            }
            if (Definition.OutputOrder != null)
            {
                foreach (var argId in Definition.OutputOrder)
                {
                    if (Arguments.ContainsKey(argId))
                    {
                        OutputArguments.Add(Arguments[argId]);
                    }
                }
            }

            // Each listed force-refresh argument is refreshed once here, which may replace
            // instances before listeners are attached below.
            if (Definition.ForceRefreshArguments != null)
            {
                foreach (var argId in Definition.ForceRefreshArguments)
                {
                    if (Arguments.ContainsKey(argId))
                    {
                        UpdateForceRefresh(Arguments[argId]);
                    }
                }
            }

            // Runs after force refresh so replaced instances get all four handlers too.
            SetupArgumentListeners();

            // A formula-typed display argument named in any NameOnly rule is flagged to convert
            // its formula to a name string.
            if (Definition.PostProcessingInfoList != null)
            {
                foreach (var arg in DisplayArguments)
                {
                    if (arg.Definition.IsFormula)
                    {
                        foreach (var postProcessing in Definition.PostProcessingInfoList)
                        {
                            if (postProcessing.NameOnly && postProcessing.Arguments.Contains(arg.Definition.ID))
                            {
                                arg.IsFormulaToNameStringConverting = true;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Swaps the instance under id for one built from argument, keeping its slot in the display
        /// and output lists, then carries the old value over. The new key is argument.ID, which may
        /// differ from id. Only the PropertyChanged and CurrentValueChanged handlers are moved
        /// here.
        /// </summary>
        void ReplaceArgument(string id, Argument argument)
        {
            if (!Arguments.ContainsKey(id))
            {
                TPLogger.Error("Non existant replace argument id " + id + " for formula " + Definition.Name);
                return;
            }
            var argTobeRemoved = Arguments[id];
            // Captured before the old instance is disposed below.
            string oldValue = argTobeRemoved.CurrentValue;
            bool wasRef = argTobeRemoved.IsReference;
            var argTobeAdded = NewArgumentInstance(Definition.Name, Definition.IsScreening, argument);
            Arguments.Remove(id);
            // Throws if argument.ID is already a key for another entry.
            Arguments.Add(argument.ID, argTobeAdded);
            if (DisplayArguments.Contains(argTobeRemoved))
            {
                // Index assignment keeps the argument's position and raises a Replace notification
                // on the ObservableCollection.
                DisplayArguments[DisplayArguments.IndexOf(argTobeRemoved)] = argTobeAdded;
            }
            if (OutputArguments.Contains(argTobeRemoved))
            {
                OutputArguments[OutputArguments.IndexOf(argTobeRemoved)] = argTobeAdded;
            }
            argTobeAdded.PropertyChanged += OnArgumentPropertyChanged;
            argTobeAdded.CurrentValueChanged += OnArgumentCurrentValueChanged;
            argTobeRemoved.PropertyChanged -= OnArgumentPropertyChanged;
            argTobeRemoved.CurrentValueChanged -= OnArgumentCurrentValueChanged;
            argTobeRemoved.Dispose();
            // Reference arguments take the old text directly; others look for a filtered enum item
            // whose Display equals the old value.
            if (wasRef)
            {
                argTobeAdded.CurrentValue = oldValue;
            }
            else
            {
                foreach (EnumValueViewModel value in argTobeAdded.FilteredValues)
                {
                    if (value.Display == oldValue)
                    {
                        argTobeAdded.CurrentItem = value;
                        // A match returns early so the defaults below are not applied.
                        return;
                    }
                }
                // No matching item: the new argument falls back to its defaults.
                argTobeAdded.ForceResetDefaults();
                argTobeAdded.UseDefaults();
            }
        }

        /// <summary>
        /// Handlers are detached only from display arguments, but every instance in Arguments is
        /// disposed and all three collections are emptied.
        /// </summary>
        void CleanupArguments()
        {
            CleanupArgumentListeners();

            foreach (ArgumentInstanceViewModel arg in Arguments.Values)
            {
                arg.Dispose();
            }
            Arguments.Clear();
            DisplayArguments.Clear();
            OutputArguments.Clear();
        }

        /// <summary>
        /// Passes the search string as a default only to display arguments whose definition allows
        /// a search key.
        /// </summary>
        public void SetupSearchDefaults(string searchString)
        {
            if (DisplayArguments == null) { return; }
            foreach(ArgumentInstanceViewModel vm in DisplayArguments)
            {
                if (vm.Definition.CanSetValueWithSearchKey)
                {
                    vm.UseSearchStringDefault(searchString);
                }
            }
        }

        protected override void OnDispose()
        {
            CleanupArguments();
            base.OnDispose();
        }

        /// <summary>
        /// Removing before adding keeps PropertyChanged and CurrentValueChanged from being
        /// subscribed twice on repeat calls; the initiating and complete handlers are only added.
        /// </summary>
        public void SetupArgumentListeners()
        {
            foreach (ArgumentInstanceViewModel arg in Arguments.Values)
            {
                arg.PropertyChanged -= OnArgumentPropertyChanged;
                arg.CurrentValueChanged -= OnArgumentCurrentValueChanged;
                arg.PropertyChanged += OnArgumentPropertyChanged;
                arg.CurrentValueChanged += OnArgumentCurrentValueChanged;
                arg.CurrentValueChangeInitiating += OnArgumentCurrentValueChangeInitiating;
                arg.CurrentValueChangeComplete += OnArgumentCurrentValueChangeComplete;
            }
        }

        /// <summary>
        /// The first argument to start a change while nothing is suspended becomes the top changer.
        /// Changes from other arguments during its cascade, such as slave updates, then don't
        /// rebuild the output. If suspension is already on, no top changer is recorded.
        /// </summary>
        void OnArgumentCurrentValueChangeInitiating(object sender, EventArgs e)
        {
            if (_suspendOutputChange) { return; }
            if (_topChanger == null)
            {
                _topChanger = sender as ArgumentInstanceViewModel;
                _suspendOutputChange = true;
            }
        }

        /// <summary>
        /// Only the top changer's completion lifts suspension; no rebuild happens here, so the
        /// output updates on the next CurrentOutput or IsVisible change.
        /// </summary>
        void OnArgumentCurrentValueChangeComplete(object sender, EventArgs e)
        {
            if (_topChanger == sender)
            {
                _suspendOutputChange = false;
                _topChanger = null;
            }
        }

        /// <summary>
        /// Only display arguments are unhooked; instances that are only in Arguments or
        /// OutputArguments keep their handlers.
        /// </summary>
        public void CleanupArgumentListeners()
        {
            foreach (ArgumentInstanceViewModel arg in DisplayArguments)
            {
                arg.PropertyChanged -= OnArgumentPropertyChanged;
                arg.CurrentValueChanged -= OnArgumentCurrentValueChanged;
            }
        }

        /// <summary>
        /// Created lazily, so the getter never returns null.
        /// </summary>
        ObservableCollection<ArgumentInstanceViewModel> _displayArguments;
        public ObservableCollection<ArgumentInstanceViewModel> DisplayArguments
        {
            get
            {
                if (_displayArguments == null)
                {
                    _displayArguments = new ObservableCollection<ArgumentInstanceViewModel>();
                }
                return _displayArguments;
            }
        }

        /// <summary>
        /// True when at least one display argument exists.
        /// </summary>
        public bool HasArguments
        {
            get
            {
                return DisplayArguments.Any();
            }
        }

        ObservableCollection<ArgumentInstanceViewModel> _outputArguments;
        public ObservableCollection<ArgumentInstanceViewModel> OutputArguments
        {
            get
            {
                if (_outputArguments == null)
                {
                    _outputArguments = new ObservableCollection<ArgumentInstanceViewModel>();
                }
                return _outputArguments;
            }
        }

        bool _isSelected;
        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                if (_isSelected != value)
                {
                    _isSelected = value;
                    OnPropertyChanged("IsSelected");
                }
            }
        }

        private ICommand _selectCommand;
        public ICommand SelectCommand
        {
            // Created once and reused; the command parameter is ignored.
            get { return _selectCommand ?? (_selectCommand = new RelayCommand(o => { IsSelected = true; })); }
        }

        /// <summary>
        /// Set by each ProcessOutput run.
        /// </summary>
        public string FqlOutput { get; protected set; }

        public event EventHandler OutputChanged;

        /// <summary>
        /// Text last announced through OutputChanged, used to suppress repeat events for unchanged
        /// text.
        /// </summary>
        string _previousTextOutput;

        /// <summary>
        /// Set to FqlOutput when the output changes; setting it raises no property-change
        /// notification.
        /// </summary>
        public string DisplayedOutputValue { get; set; }

        /// <summary>
        /// Always rebuilds the text, but announces it only when forced or different. On the first
        /// call _previousTextOutput is null, so even an empty result fires the event.
        /// </summary>
        private void OnOutputChanged(bool forceUpdate = false)
        {
            ProcessOutput();
            if ((forceUpdate || _previousTextOutput != FqlOutput))
            {
                _previousTextOutput = FqlOutput;
                DisplayedOutputValue = FqlOutput;
                if (OutputChanged != null)
                {
                    OutputChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Unknown IDs are ignored.
        /// </summary>
        public void SetArgumentValue(string argId, string value)
        {
            if (Arguments.ContainsKey(argId))
            {
                Arguments[argId].CurrentValue = value;
            }
        }

        public void RecalculateOutput()
        {
            OnOutputChanged();
        }

        /// <summary>
        /// Each (old, new) pair sets CurrentValue to the new name on every output argument that is
        /// a reference and whose ReferenceName equals the old name; pairs apply in list order.
        /// </summary>
        public void ReplaceReferenceNames(List<Tuple<string, string>> replacements)
        {
            foreach (var tuple in replacements)
            {
                foreach (var arg in OutputArguments)
                {
                    if (arg.IsReference && tuple.Item1 == arg.ReferenceName)
                    {
                        arg.CurrentValue = tuple.Item2;
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes each output argument's reference value, then re-feeds every slave once if any
        /// value changed; exceptions are logged, not thrown.
        /// </summary>
        public void UpdateReferenceValues()
        {
            try
            {
                bool needUpdateSlaves = false;
                foreach (var arg in OutputArguments)
                {
                    string oldReferenceValue = arg.ReferenceValue;
                    arg.UpdateReferenceValue();
                    if (oldReferenceValue != arg.ReferenceValue)
                    {
                        needUpdateSlaves = true;
                    }
                }
                if (needUpdateSlaves)
                {
                    UpdateAllSlaves();
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Stores the mode and passes it to every instance; the output is not rebuilt here even
        /// though Escape depends on the mode.
        /// </summary>
        public void UpdateMode(ModeBase mode)
        {
            _mode = mode;
            foreach (ArgumentInstanceViewModel arg in Arguments.Values)
            {
                arg.UpdateMode(mode);
            }
        }

        /// <summary>
        /// Resets every argument with output suspended, re-feeds slaves once if any value or output
        /// changed, then forces OutputChanged even if the text is unchanged.
        /// </summary>
        public void UseDefaultArguments()
        {
            _suspendOutputChange = true;
            var needSlaveUpdate = false;
            // The key snapshot keeps the loop valid if Arguments is modified while arguments
            // reset.
            foreach (var id in Arguments.Keys.ToList())
            {
                var argVM = Arguments[id];
                var oldValue = argVM.CurrentValue;
                var oldOutput = argVM.CurrentOutput;
                argVM.ResetDefaults();
                argVM.UseDefaults();
                if (oldValue != argVM.CurrentValue || oldOutput != argVM.CurrentOutput)
                {
                    needSlaveUpdate = true;
                }
            }
            if (needSlaveUpdate)
            {
                UpdateAllSlaves();
            }
            _suspendOutputChange = false;
            OnOutputChanged(true);
        }

        /// <summary>
        /// Appends N blank arguments with IDs temp0 to temp(N-1) to both lists, the dictionary and
        /// the definition's order lists. IDs restart at temp0 on every call, so Arguments must not
        /// already hold them or Dictionary.Add throws. No listeners are attached and the output is
        /// not rebuilt.
        /// </summary>
        public void AddExtraArguments(int numberOfArgumentsToAdd)
        {
            for (int counter = 0; counter < numberOfArgumentsToAdd; counter++)
            {
                Argument argument = new Argument()
                {
                    ID = "temp" + counter.ToString()
                };
                var argInst = NewArgumentInstance(Definition.Name, Definition.IsScreening, argument);
                OutputArguments.Add(argInst);
                DisplayArguments.Add(argInst);
                Arguments.Add(argument.ID, argInst);
                Definition.OutputOrder.Add(argument.ID);
                Definition.DisplayOrder.Add(argument.ID);
            }
        }

        /// <summary>
        /// For each shortcut argument, matching display arguments are set. Enums select the first
        /// filtered value whose Display and Output both match; with no match the current item is
        /// unchanged. Other arguments receive the OutputValue as their value.
        /// </summary>
        public void ApplyShortcut(Shortcut shortcut)
        {
            if (shortcut == null)
            {
                return;
            }

            foreach (var shortcutArg in shortcut.Arguments)
            {
                foreach (var displayArg in DisplayArguments)
                {
                    if (displayArg.Definition.ID != shortcutArg.ID)
                    {
                        continue;
                    }
                    if (displayArg.Definition.IsEnum)
                    {
                        foreach (var enumValue in displayArg.FilteredValues)
                        {
                            if (enumValue.Display == shortcutArg.DisplayValue && enumValue.Output == shortcutArg.OutputValue)
                            {
                                displayArg.CurrentItem = enumValue;
                                break;
                            }
                        }
                    } else
                    {
                        displayArg.CurrentValue = shortcutArg.OutputValue;
                    }
                }
            }
        }

        /// <summary>
        /// For each master/slave rule, gathers the masters' MasterValue in rule order and passes
        /// the list to the slave. A missing key throws; the error is logged and the remaining rules
        /// are skipped.
        /// </summary>
        private void UpdateAllSlaves()
        {
            try
            {
                if (Definition.MasterSlaveInfoList == null) { return; }
                foreach (MasterSlaveInfo info in Definition.MasterSlaveInfoList)
                {
                    List<string> masterValueList = new List<string>();
                    foreach (string master in info.Masters)
                    {
                        masterValueList.Add(Arguments[master].MasterValue);
                    }
                    Arguments[info.Slave].SetMasterValue(masterValueList);
                }
            } catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Updates only rules that list this master. A missing slave is skipped, but a missing
        /// master throws to the caller's catch.
        /// </summary>
        private void UpdateSlaves(string master)
        {
            if (Definition.MasterSlaveInfoList == null) { return; }
            foreach (MasterSlaveInfo info in Definition.MasterSlaveInfoList)
            {
                if (info.Masters.Contains(master))
                {
                    List<string> masterValueList = new List<string>();
                    foreach (string myMaster in info.Masters)
                    {
                        masterValueList.Add(Arguments[myMaster].MasterValue);
                    }
                    if (Arguments.ContainsKey(info.Slave))
                    {
                        Arguments[info.Slave].SetMasterValue(masterValueList);
                    }
                }
            }
        }

        /// <summary>
        /// If the argument is a force-refresh argument, it requests refresh info for this formula,
        /// argument, master value and screening flag, then replaces each returned argument. All
        /// slaves are re-fed even when nothing was returned, and it stops after the first matching
        /// ID.
        /// </summary>
        private void UpdateForceRefresh(ArgumentInstanceViewModel argument)
        {
            if (Definition.ForceRefreshArguments == null)
            {
                return;
            }
            foreach (string forceRefreshArgument in Definition.ForceRefreshArguments)
            {
                if (forceRefreshArgument == argument.Definition.ID)
                {
                    TPLogger.Info("Forcing refresh because of arg " + forceRefreshArgument);
                    ArgRefreshInfo refreshInfo = ServiceManager.GetArgRefreshInfo(new ArgRefreshArgs(Definition.Name, argument.Definition.ID, argument.MasterValue, Definition.IsScreening));
                    if (refreshInfo?.Arguments != null && refreshInfo.Arguments.Keys.Count > 0)
                    {
                        foreach (var key in refreshInfo.Arguments.Keys)
                        {
                            ReplaceArgument(key, refreshInfo.Arguments[key]);
                        }
                    }
                    UpdateAllSlaves();
                    return;
                }
            }
        }

        /// <summary>
        /// Slaves are updated before the force refresh, so the refresh request follows the slave
        /// updates.
        /// </summary>
        void OnArgumentCurrentValueChanged(object sender, EventArgs e)
        {
            try
            {
                var arg = sender as ArgumentInstanceViewModel;
                if (arg != null)
                {
                    UpdateSlaves(arg.Definition.ID);
                    UpdateForceRefresh(arg);
                }
            } catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Only CurrentOutput and IsVisible changes rebuild the output, and not while suspended.
        /// </summary>
        void OnArgumentPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try { 
                if (e.PropertyName == "CurrentOutput" || e.PropertyName == "IsVisible")
                {
                    if (!_suspendOutputChange) { OnOutputChanged(); }
                }
            } catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// In Excel-escaped mode each double quote is doubled: a"b becomes a""b.
        /// </summary>
        string Escape(string input)
        {
            if (IsExcelEscaped)
            {
                return input.Replace("\"", "\"\"");
            }
            return input;
        }

        /// <summary>
        /// Builds FqlOutput in passes over the output arguments. It applies blank-ignoring,
        /// NoPaste, post-processing rules, delimiters, screening equivalents and space clearing,
        /// then assembles the name, arguments, attribute and trailing parts. Ignored IDs drop out
        /// of later passes, and each argument's ProcessedOutput is rewritten as it goes.
        /// </summary>
        protected virtual void ProcessOutput()
        {
            FqlOutput = "";
            var argsMap = new Dictionary<string, ArgumentInstanceViewModel>();
            for (int index = 0; index < OutputArguments.Count; index++)
            {
                // Every output argument's ProcessedOutput starts from CurrentOutput, with null
                // becoming empty.
                OutputArguments[index].ProcessedOutput = OutputArguments[index].CurrentOutput ?? "";
                // A "Select Formula" placeholder is kept out of argsMap unless the name starts
                // with "%", so rules don't see it. Later passes over OutputArguments still include
                // it.
                if (OutputArguments[index].ProcessedOutput == "Select Formula" && !Definition.Name.StartsWith("%"))
                {
                    continue;
                }
                // Arguments not part of the output are blanked but stay in argsMap.
                if (!OutputArguments[index].IsPartOfOutput)
                {
                    OutputArguments[index].ProcessedOutput = "";
                }
                // If an ID repeats in the output list, the last one wins in the map.
                argsMap[OutputArguments[index].Definition.ID] = OutputArguments[index];
            }
            var argIDsToIgnore = new HashSet<string>();
            if (Definition.PostProcessingInfoList != null)
            {
                foreach (var postProcessingInfo in Definition.PostProcessingInfoList)
                {
                    // Blank arguments in an IgnoreBlankOutput rule are ignored, except the last
                    // one when every earlier one was blank. For [a,b,c] all blank, a and b are
                    // ignored and c stays; with a="x", b and c are both ignored. An ID missing
                    // from argsMap also counts as non-blank.
                    if (postProcessingInfo.IgnoreBlankOutput)
                    {
                        bool dontIgnore = true;
                        for (int index = 0; index < postProcessingInfo.Arguments.Count; index++)
                        {
                            if (argsMap.ContainsKey(postProcessingInfo.Arguments[index]) && string.IsNullOrEmpty(argsMap[postProcessingInfo.Arguments[index]].ProcessedOutput))
                            {
                                if (index == postProcessingInfo.Arguments.Count - 1 && dontIgnore)
                                {
                                }
                                else
                                {
                                    argIDsToIgnore.Add(postProcessingInfo.Arguments[index]);
                                }
                            } else
                            {
                                dontIgnore = false;
                            }
                        }
                    }
                }
            }
            // NoPaste items are emptied and ignored regardless of rules.
            foreach (var arg in OutputArguments)
            {
                if (arg.CurrentItem != null && arg.CurrentItem.NoPaste)
                {
                    arg.ProcessedOutput = "";
                    argIDsToIgnore.Add(arg.Definition.ID);
                }
            }
            if (Definition.PostProcessingInfoList != null)
            {
                foreach (var postProcessingInfo in Definition.PostProcessingInfoList)
                {
                    // Merges neighbours in a chain: after a successful merge the target carries
                    // forward, so a="1", b="2", c="" with "-" gives a="1-2". A failed pair
                    // restarts the chain at its second argument.
                    if (postProcessingInfo.Merge && postProcessingInfo.Arguments.Count >= 2)
                    {
                        string mergeTargetID = null;
                        for (int index = 0; index < postProcessingInfo.Arguments.Count - 1; index++)
                        {
                            var arg1ID = mergeTargetID ?? postProcessingInfo.Arguments[index];
                            var arg2ID = postProcessingInfo.Arguments[index + 1];
                            mergeTargetID = null;
                            if (argsMap.ContainsKey(arg1ID) && argsMap[arg1ID].IsPartOfOutput && !argIDsToIgnore.Contains(arg1ID)
                                && argsMap.ContainsKey(arg2ID) && argsMap[arg2ID].IsPartOfOutput && !argIDsToIgnore.Contains(arg2ID))
                            {
                                // The delimiter is added only between two non-empty outputs.
                                if (!string.IsNullOrEmpty(argsMap[arg1ID].ProcessedOutput) && !string.IsNullOrEmpty(argsMap[arg2ID].ProcessedOutput))
                                {
                                    argsMap[arg1ID].ProcessedOutput += postProcessingInfo.MergeDelimeter;
                                }
                                argsMap[arg1ID].ProcessedOutput += argsMap[arg2ID].ProcessedOutput;
                                argsMap[arg2ID].ProcessedOutput = string.Empty;
                                argIDsToIgnore.Add(arg2ID);
                                mergeTargetID = arg1ID;
                            }
                        }
                    }

                    // The first part-of-output argument containing "(" is cut before it, so
                    // "SUM(A1)" becomes "SUM"; every later such argument in the rule is blanked.
                    if (postProcessingInfo.NameOnly)
                    {
                        bool foundFirst = false;
                        foreach (var argID in postProcessingInfo.Arguments)
                        {
                            if (argsMap.ContainsKey(argID) && argsMap[argID].IsPartOfOutput)
                            {
                                if (!foundFirst && argsMap[argID].ProcessedOutput.Contains("("))
                                {
                                    argsMap[argID].ProcessedOutput = argsMap[argID].ProcessedOutput.Substring(0, argsMap[argID].ProcessedOutput.IndexOf('('));
                                    foundFirst = true;
                                }
                                else if (foundFirst)
                                {
                                    argsMap[argID].ProcessedOutput = "";
                                }
                            }
                        }
                    }
                    // True when no part-of-output argument in the rule has text; used by
                    // NoWrapperOnEmptyResult.
                    bool empty = true;
                    foreach (var argID in postProcessingInfo.Arguments)
                    {
                        if (argsMap.ContainsKey(argID) && argsMap[argID].IsPartOfOutput && !string.IsNullOrEmpty(argsMap[argID].ProcessedOutput))
                        {
                            empty = false;
                            break;
                        }
                    }
                    // Prefixes go on the first eligible argument. The prefix is added only to
                    // non-empty text, and the wrapper prefix goes outside it: wrapperPrefix +
                    // prefix + text.
                    foreach (var argID in postProcessingInfo.Arguments)
                    {
                        if (argsMap.ContainsKey(argID) && argsMap[argID].IsPartOfOutput && !argIDsToIgnore.Contains(argID))
                        {
                            var output = argsMap[argID].ProcessedOutput ?? "";
                            if (!string.IsNullOrEmpty(postProcessingInfo.Prefix) && !string.IsNullOrEmpty(output))
                            {
                                output = Escape(postProcessingInfo.Prefix) + output;
                            }
                            if (!string.IsNullOrEmpty(postProcessingInfo.WrapperPrefix) && !(postProcessingInfo.NoWrapperOnEmptyResult && empty))
                            {
                                output = Escape(postProcessingInfo.WrapperPrefix) + output;
                            }
                            argsMap[argID].ProcessedOutput = output;
                            break;
                        }
                    }
                    // Suffixes go on the last eligible argument, found from the end. The suffix is
                    // added even to empty text, and the wrapper suffix goes outside it: text +
                    // suffix + wrapperSuffix.
                    for (int index = postProcessingInfo.Arguments.Count - 1; index >= 0; index--)
                    {
                        if (argsMap.ContainsKey(postProcessingInfo.Arguments[index]) && argsMap[postProcessingInfo.Arguments[index]].IsPartOfOutput && !argIDsToIgnore.Contains(postProcessingInfo.Arguments[index]))
                        {
                            var output = argsMap[postProcessingInfo.Arguments[index]].ProcessedOutput;
                            if (!string.IsNullOrEmpty(postProcessingInfo.Suffix))
                            {
                                output += Escape(postProcessingInfo.Suffix);
                            }
                            if (!string.IsNullOrEmpty(postProcessingInfo.WrapperSuffix) && !(postProcessingInfo.NoWrapperOnEmptyResult && empty))
                            {
                                output += Escape(postProcessingInfo.WrapperSuffix);
                            }
                            argsMap[postProcessingInfo.Arguments[index]].ProcessedOutput = output;
                            break;
                        }
                    }
                    foreach (var argID in postProcessingInfo.Arguments)
                    {
                        if (argsMap.ContainsKey(argID) && argsMap[argID].IsPartOfOutput && !argIDsToIgnore.Contains(argID) && postProcessingInfo.TrimDoubleQuotes)
                        {
                            argsMap[argID].TrimQuotes();
                        }
                    }
                }
            }
            // Walking back from the end, trailing empty arguments get no delimiter; from the last
            // non-empty one leftward, each earlier eligible ID gets one delimiter. With "," and
            // a="1", b="", c="3", d="", this gives a="1,", b=",", c="3", d="", joining to "1,,3".
            var notEmptyArgFound = false;
            var argsDone = new HashSet<string>();
            for (int index = OutputArguments.Count - 1; index >= 0; index--)
            {
                if (OutputArguments[index].IsPartOfOutput && !argIDsToIgnore.Contains(OutputArguments[index].Definition.ID) && 
                    !OutputArguments[index].Definition.AppendToFormulaName && 
                    !OutputArguments[index].Definition.AppendAfterParenthesis)
                {
                    if (notEmptyArgFound)
                    {
                        if (!argsDone.Contains(OutputArguments[index].Definition.ID))
                        {
                            OutputArguments[index].ProcessedOutput += Definition.ArgumentDelimiter;
                        }
                        argsDone.Add(OutputArguments[index].Definition.ID);
                    } else if (OutputArguments[index].ProcessedOutput != "")
                    {
                        notEmptyArgFound = true;
                    }
                }
            }
            // Eligible arguments are counted in order. One whose text is just the delimiter takes
            // the screening equivalent at its position: with equivalents ["", "0"] and a second
            // argument of ",", that argument becomes "0,".
            if (Definition.IsScreening && Definition.ScreeningEquivalenceArguments != null)
            {
                int instanceCount = 0;
                for (int index = 0; index < OutputArguments.Count; index++)
                {
                    if (OutputArguments[index].IsPartOfOutput && !argIDsToIgnore.Contains(OutputArguments[index].Definition.ID) && 
                        !OutputArguments[index].Definition.AppendToFormulaName && 
                        !OutputArguments[index].Definition.AppendAfterParenthesis)
                    {
                        if (OutputArguments[index].ProcessedOutput == Definition.ArgumentDelimiter && instanceCount < Definition.ScreeningEquivalenceArguments.Count && !string.IsNullOrEmpty(Definition.ScreeningEquivalenceArguments[instanceCount]))
                        {
                            OutputArguments[index].ProcessedOutput = Definition.ScreeningEquivalenceArguments[instanceCount] + Definition.ArgumentDelimiter;
                        }
                        instanceCount++;
                    }
                }
            }
            // A single-space output is treated as empty.
            for (int index = 0; index < OutputArguments.Count; index++)
            {
                if (OutputArguments[index].IsPartOfOutput && !argIDsToIgnore.Contains(OutputArguments[index].Definition.ID) && OutputArguments[index].ProcessedOutput == " ")
                {
                    OutputArguments[index].ProcessedOutput = "";
                }
            }
            var total = Definition.Name;
            var argsTotal = "";
            foreach (var arg in OutputArguments)
            {
                if (arg.IsPartOfOutput && !argIDsToIgnore.Contains(arg.Definition.ID))
                {
                    if (arg.Definition.AppendToFormulaName)
                    {
                        total += arg.ProcessedOutput;
                    } else if (!arg.Definition.AppendAfterParenthesis)
                    {
                        argsTotal += arg.ProcessedOutput;
                    }
                }
            }
            // TrimEnd removes every trailing copy of the delimiter's first character, so "1,2,,"
            // becomes "1,2".
            if (Definition.ArgumentDelimiter.Length > 0)
            {
                argsTotal = argsTotal.TrimEnd(Definition.ArgumentDelimiter[0]);
            }
            // Parentheses are added only when argument text remains, so a formula F with "1," and
            // "2" gives "F(1,2)" and one with none gives "F".
            if (!string.IsNullOrEmpty(argsTotal))
            {
                total += "(" + argsTotal + ")";
            }
            if (!string.IsNullOrEmpty(Attribute))
            {
                total += "." + Attribute;
            }
            // After-parenthesis parts are added with a space whenever non-empty, without checking
            // IsPartOfOutput or the ignore set.
            foreach (var arg in OutputArguments)
            {
                if (arg.Definition.AppendAfterParenthesis && arg.ProcessedOutput != "")
                {
                    total += " " + arg.ProcessedOutput;
                }
            }
            total = total.TrimEnd();
            FqlOutput = total;
            // ProcessedOutputWithoutDelimiter is set only for one-character delimiters; otherwise
            // the value from an earlier run remains.
            if (Definition.ArgumentDelimiter.Length == 1)
            {
                var delimiter = Definition.ArgumentDelimiter[0];
                foreach (var arg in OutputArguments)
                {
                    arg.ProcessedOutputWithoutDelimiter = arg.ProcessedOutput.TrimEnd(delimiter);
                }
            }
        }
    }
}
