/*
 * Holds the state of one formula argument: the text the user typed or picked, the string that goes
 * into the formula, and whether that text is a reference. Setting CurrentValue or CurrentItem runs
 * UpdateResult, which derives CurrentOutput and the reference fields, then SaveDefaults writes the
 * choice to the ArgumentValueCache under the definition's key. Construction seeds that cache from
 * the definition and reads it back, with IsInitializing stopping the round trip from saving.
 * Master values passed to SetMasterValue set the enabled and visible flags and filter the enum
 * list. Lookup dialogs and the cell picker feed their results back through the same setters.
 */
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.CellRefPicker;
using BelreVo.Utilities.Office.ReferenceManagerFlyout;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Windows.Input;
using System.Windows.Threading;
using ReferenceValueInputTypes = BelreVo.Utilities.Office.ReferenceManagerFlyout.ReferenceValueInputTypes;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class ArgumentInstanceViewModel : ViewModelBase
    {
        /// <summary>
        /// Both defaults are empty, so a new instance starts with empty text and output, and a
        /// missing definition default is cached as empty.
        /// </summary>
        private const string _defaultValue = "";
        private const string _defaultOutput = "";
        private const string _placeholderText = "Select Formula";
        /// <summary>
        /// Upper-casing free text in UpdateResult turns the placeholder into this form, so
        /// CurrentValue and UpdateResult map it back to the mixed-case text and the placeholder
        /// still compares equal.
        /// </summary>
        private const string _upperCasePlaceholderText = "SELECT FORMULA";

        private string _currentValue = _defaultValue;
        private string _currentOutput = _defaultOutput;
        /// <summary>
        /// Supplies IsExcelEscaped, CanReference and the reference expression object; it is
        /// replaced only through UpdateMode.
        /// </summary>
        private ModeBase _mode;
        private bool _isPlaceholder;
        private bool _locked;
        private bool _isEnabled = true;
        private bool _isVisible = true;
        private ICommand _launchLookup;
        private ICommand _launchCellRefPicker;
        private ICommand _apwSelectReferenceCommand;
        private string _processedOutput;
        private string _processedPreview;
        private EnumValueViewModel _currentItem;
        private string _referenceName;

        /// <summary>
        /// Because of the Conditional attribute, calls to this method are removed at compile time
        /// unless DEBUG_ARGS is defined.
        /// </summary>
        [Conditional("DEBUG_ARGS")]
        private void PrintArgumentDebugInfo(string message)
        {
            TPLogger.Info(message);
        }

        #region Publics

        public string FormulaName { get; set; }

        public bool IsScreening { get; set; }

        public ArgumentDefinitionViewModel Definition { get; private set; }

        public event EventHandler CurrentValueChanged;

        public event EventHandler CurrentValueChangeInitiating;

        public event EventHandler CurrentValueChangeComplete;

        public event EventHandler ResultsReset;

        #endregion
        #region Private Properties and Fields

        /// <summary>
        /// While true, SetMasterValue returns at once. PreventMasterProcessingUntilDispatchLoaded
        /// sets it and later clears it.
        /// </summary>
        private bool ShouldDisableMasterProcessing { get; set; }

        /// <summary>
        /// The counts differ only when master filtering has dropped items from FilteredValues, so
        /// an argument with nothing hidden, or with no enum values, reports false.
        /// </summary>
        public bool HasMaster => FilteredValues.Count != UnfilteredValues.Count;

        /// <summary>
        /// True only around the selection in UseSearchStringDefault, so that a guessed value is not
        /// written to the cache.
        /// </summary>
        private bool IsSetBySearchString { get; set; }

        /// <summary>
        /// True during the constructor, so that the CurrentValue and Locked setters do not write
        /// back to the cache what UseDefaults has just read from it.
        /// </summary>
        private bool IsInitializing { get; set; }

        #endregion
        #region Display Stuff

        #region Current Value & Argument Placeholder

        /// <summary>
        /// Setting true also replaces CurrentValue with the placeholder text; setting false leaves
        /// CurrentValue unchanged. The CurrentValue setter clears the flag as soon as other text is
        /// set, and it does not call back here because the placeholder text equals itself.
        /// </summary>
        public bool IsPlaceholder
        {
            get
            {
                return _isPlaceholder;
            }
            set
            {
                _isPlaceholder = value;
                if (_isPlaceholder)
                {
                    CurrentValue = _placeholderText;
                }
                OnPropertyChanged(nameof(IsPlaceholder));
            }
        }

        // This is the exact text as entered or selected 
        public string CurrentValue
        {
            get
            {
                return _currentValue;
            }
            set
            {
                // Listeners hear Initiating before anything changes, and Complete after the
                // property notice but before UpdateResult, so CurrentOutput still holds the old
                // result at that point. They hear Changed only after the result is rebuilt, and
                // only when the text really differs.
                CurrentValueChangeInitiating?.Invoke(this, EventArgs.Empty);

                string oldValue = _currentValue;
                // Null becomes empty, and "SELECT FORMULA" anywhere in the text is turned back
                // into "Select Formula", so an upper-cased placeholder read back from output still
                // counts as the placeholder.
                _currentValue = value ?? "";
                _currentValue = _currentValue.Replace(_upperCasePlaceholderText, _placeholderText);

                if (IsPlaceholder && _currentValue != _placeholderText)
                {
                    IsPlaceholder = false;
                }

                // A selected item stays only while its Display matches the text exactly, so typing
                // anything else drops the selection and the value becomes free text. When the
                // CurrentItem setter drives this path, the texts match and the item is kept.
                if (CurrentItem != null && _currentValue != CurrentItem.Display)
                {
                    CurrentItem = null;
                }

                OnPropertyChanged(nameof(CurrentValue));

                CurrentValueChangeComplete?.Invoke(this, EventArgs.Empty);

                // This runs even when the text is unchanged, so assigning the same value again
                // re-reads the reference and refreshes the output.
                UpdateResult();

                if (oldValue != _currentValue)
                {
                    CurrentValueChanged?.Invoke(this, EventArgs.Empty);
                }

                if (!IsInitializing)
                {
                    // Formula-type arguments and values picked by UseSearchStringDefault are never
                    // cached. Any other argument is saved on every real change once construction
                    // is over.
                    if (oldValue != _currentValue && !Definition.IsFormula && !IsSetBySearchString)
                    {
                        SaveDefaults();
                    }
                }
            }
        }

        /// <summary>
        /// For a reference this is the value the reference resolves to, not the escaped expression;
        /// otherwise it is the same as CurrentOutput. UpdateResult raises its change notice.
        /// </summary>
        public string CurrentEvaluatedOutput => IsReference ? ReferenceValue : CurrentOutput;

        public bool Locked
        {
            get
            {
                return _locked;
            }
            set
            {
                _locked = value;
                OnPropertyChanged(nameof(Locked));
                // While locked, UpdateResult emits the raw text and ignores references.
                UpdateResult();

                // Because Locked is already true here, SaveDefaults removes the cache entry
                // instead of writing one. Unlocking saves nothing.
                if (_locked)
                {
                    if (!IsInitializing)
                    {
                        if (!Definition.IsFormula)
                        {
                            SaveDefaults();
                        }
                    }
                }
            }
        }

        // This is the value used in constructing the Argument Value's formula
        public string CurrentOutput
        {
            get
            {
                return _currentOutput;
            }
            private set
            {
                // Only UpdateResult assigns this.
                _currentOutput = value;
                OnPropertyChanged(nameof(CurrentOutput));
            }
        }

        public ICommand LaunchMore { get; set; }

        /// <summary>
        /// Each command is created on first read and reused afterwards.
        /// </summary>
        public ICommand LaunchLookup => _launchLookup ?? (_launchLookup = new RelayCommand(o =>
        {
            LaunchLookupDialogAsync();
        }));

        public ICommand LaunchCellRefPicker => _launchCellRefPicker ?? (_launchCellRefPicker = new RelayCommand(o =>
        {
            LaunchCellRefPickerAsync();
        }));

        /// <summary>
        /// The command parameter is passed unchanged to HandleApwSelectReference, which ignores
        /// anything that is not a ReferenceUpdate.
        /// </summary>
        public ICommand ApwSelectReferenceCommand => _apwSelectReferenceCommand ?? (_apwSelectReferenceCommand = new RelayCommand(o =>
        {
            HandleApwSelectReference(o);
        }));

        #endregion

        #region Enabled and Visible

        public bool IsEnabled
        {
            get
            {
                return _isEnabled;
            }
            set
            {
                // Only real changes raise a notice; IsVisible below raises one on every set.
                if (_isEnabled != value)
                {
                    _isEnabled = value;
                    OnPropertyChanged(nameof(IsEnabled));
                }
            }
        }

        public bool IsVisible
        {
            get
            {
                return _isVisible;
            }
            private set
            {
                _isVisible = value;
                OnPropertyChanged(nameof(IsVisible));
            }
        }

        /// <summary>
        /// Arguments hidden by the definition or by VisibleOn are reported as not part of the
        /// output.
        /// </summary>
        public bool IsPartOfOutput => IsVisible;

        #endregion

        #region Preview Display

        // This is the value after being post-processed
        public string ProcessedOutput
        {
            get
            {
                return _processedOutput;
            }
            set
            {
                _processedOutput = value;
                OnPropertyChanged(nameof(ProcessedOutput));

                if (_processedOutput != null)
                {
                    // The preview drops the "& and &" joints and collapses doubled quotes. For
                    // example, "abc"&A1&"def" becomes "abcA1def", and He said ""hi"" becomes He
                    // said "hi".
                    ProcessedPreview = ProcessedOutput.Replace("\"&", "").Replace("&\"", "").Replace("\"\"", "\"");
                }
                else
                {
                    ProcessedPreview = "";
                }
            }
        }
        public string ProcessedPreview
        {
            get
            {
                return _processedPreview;
            }
            private set
            {
                _processedPreview = value;
                OnPropertyChanged(nameof(ProcessedPreview));
            }
        }

        // This is used to test if this outputs the same value as without any post-processing (used for both quote wrapping as well as Name() conversion, but will need an extra check for quote cases)
        public string ProcessedOutputWithoutDelimiter { private get; set; }

        /// <summary>
        /// Compares against the value the caller stored in ProcessedOutputWithoutDelimiter. Until
        /// that is set it is null, so any non-null output counts as post-processed.
        /// </summary>
        public bool IsPostProcessed => CurrentOutput != ProcessedOutputWithoutDelimiter;

        /// <summary>
        /// Decides in UpdateResult whether double quotes in enum or free-text output are doubled.
        /// </summary>
        public bool IsExcelEscaped => _mode.IsExcelEscaped;

        public bool IsFormulaToNameStringConverting { get; set; }

        /// <summary>
        /// Falls back to the lookup button text when the label is null, empty or whitespace.
        /// </summary>
        public string LabelWithButtonFailover => string.IsNullOrWhiteSpace(Definition.Label) ? Definition.LookupButtonText : Definition.Label;

        #endregion
        #endregion
        #region Enumerable Values

        /// <summary>
        /// Holds every value from the definition plus any custom ones from the lookup dialog.
        /// FilteredValues holds a subset of the same instances in the same order, so Contains and
        /// IndexOf work across both lists.
        /// </summary>
        public ObservableCollection<EnumValueViewModel> UnfilteredValues { get; private set; }

        public ObservableCollection<EnumValueViewModel> FilteredValues { get; private set; }

        /// <summary>
        /// Each read builds a new collection from FilteredValues, so bound views see a change only
        /// when FilterValues raises this property's notice.
        /// </summary>
        public ObservableCollection<string> FilteredDisplayValues
        {
            get
            {
                ObservableCollection<string> displayCollection = new ObservableCollection<string>();
                if (FilteredValues != null)
                {
                    foreach (EnumValueViewModel value in FilteredValues)
                    {
                        displayCollection.Add(value.Display);
                    }
                }

                return displayCollection;
            }
        }

        /// <summary>
        /// This is the same one-shot copy as FilteredDisplayValues, but built from Output.
        /// </summary>
        public ObservableCollection<string> FilteredOutputValues
        {
            get
            {
                ObservableCollection<string> outputCollection = new ObservableCollection<string>();
                if (FilteredValues != null)
                {
                    foreach (EnumValueViewModel value in FilteredValues)
                    {
                        outputCollection.Add(value.Output);
                    }
                }

                return outputCollection;
            }
        }

        /// <summary>
        /// The Display match is exact and case-sensitive, and it returns the first hit or null.
        /// FindEnumDisplayValue below matches Output ignoring case. Both search only the visible
        /// values.
        /// </summary>
        public string FindEnumOutputValue(string value)
        {
            foreach (EnumValueViewModel enumValue in FilteredValues)
            {
                if (enumValue.Display == value)
                {
                    return enumValue.Output;
                }
            }

            return null;
        }

        public string FindEnumDisplayValue(string value)
        {
            foreach (EnumValueViewModel enumValue in FilteredValues)
            {
                if (string.Equals(enumValue.Output, value, StringComparison.OrdinalIgnoreCase))
                {
                    return enumValue.Display;
                }
            }

            return null;
        }

        public EnumValueViewModel CurrentItem
        {
            get
            {
                return _currentItem;
            }
            set
            {
                // The field is set before CurrentValue, so the CurrentValue setter sees the new
                // item's Display as matching and keeps the item. Setting null changes only the
                // selection and leaves CurrentValue as it was.
                _currentItem = value;
                if (_currentItem != null)
                {
                    CurrentValue = _currentItem.Display;
                }
                OnPropertyChanged(nameof(CurrentItem));
            }
        }

        public void PreventMasterProcessingUntilDispatchLoaded()
        {
            // SetMasterValue is blocked until the calling thread's dispatcher reaches ContextIdle
            // priority, which runs after the normal, render and loaded work already queued. Master
            // values pushed during loading therefore do not re-filter this argument. The flag
            // clears only when that dispatcher processes its queue.
            ShouldDisableMasterProcessing = true;

            var dispatchAction = new DispatcherOperationCallback(o =>
            {
                try
                {
                    ShouldDisableMasterProcessing = false;
                }
                catch (Exception ex)
                {
                    TPLogger.Error(ex);
                }

                return false;
            });

            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.ContextIdle, dispatchAction, null);
        }

        /// <summary>
        /// Select value by <paramref name="outputText"/>, or returns false if not found
        /// </summary>
        /// <param name="outputText"></param>
        /// <returns></returns>
        public bool SelectByOutputValue(string outputText)
        {
            // Output is matched ignoring case, the first match wins, and only visible values are
            // considered. On a match the CurrentItem setter updates the text and the result, and
            // outside construction it may also save to the cache.
            var match = FilteredValues.FirstOrDefault(filteredValue => string.Equals(filteredValue.Output, outputText, StringComparison.OrdinalIgnoreCase));
            if (match != null)
            {
                CurrentItem = match;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Select value by <paramref name="displayText"/>, or returns false if not found
        /// </summary>
        /// <param name="displayText"></param>
        /// <returns></returns>
        public bool SelectByDisplayValue(string displayText)
        {
            // This is the same as SelectByOutputValue, but it matches Display ignoring case.
            var match = FilteredValues.FirstOrDefault(filteredValue => string.Equals(filteredValue.Display, displayText, StringComparison.OrdinalIgnoreCase));
            if (match != null)
            {
                CurrentItem = match;
                return true;
            }
            return false;
        }
        #endregion
        #region Constructor and Cleanup

        /// <summary>
        /// Order matters here. MasterValues and Reference must exist before UseDefaults runs,
        /// because UpdateResult clears MasterValues and, when CanReference is true, writes the text
        /// into Reference. A null cache gives this instance a private cache that no other argument
        /// shares.
        /// </summary>
        public ArgumentInstanceViewModel(string formulaName, bool isScreening, Argument argument, ArgumentValueCache cache, ModeBase mode)
        {
            FormulaName = formulaName;
            IsScreening = isScreening;

            // use a new cache if caller did not pass in a valid cache object
            if (cache == null)
            {
                cache = new ArgumentValueCache();
            }

            ArgumentValueCache = cache;
            Definition = new ArgumentDefinitionViewModel(argument);
            _mode = mode;
            // Referencing needs the mode, the definition and a known argument type to all allow
            // it. UpdateMode recomputes this with the same rule.
            CanReference = IsModeReferenceable && Definition.CanReference && !Definition.IsUnknown;

            MasterValues = new List<string>();
            UnfilteredValues = new ObservableCollection<EnumValueViewModel>();
            FilteredValues = new ObservableCollection<EnumValueViewModel>();
            Reference = mode.GetReferenceExpression();

            // Each value is added to both lists as one instance, so filtering moves shared objects
            // rather than copies.
            foreach (EnumValue value in Definition.Values)
            {
                var unfilteredValue = new EnumValueViewModel(value);
                UnfilteredValues.Add(unfilteredValue);
                FilteredValues.Add(unfilteredValue);
            }

            // SetupDefaults seeds the cache only when no entry exists, so a value already cached
            // under the same key wins. UseDefaults then applies it while saving is suppressed.
            IsInitializing = true;
            SetupDefaults();
            UseDefaults();

            // FilterByMaster later recomputes both flags from EnabledOn and VisibleOn, which can
            // turn them back on.
            if (Definition.AlwaysDisabled)
            {
                IsEnabled = false;
            }
            if (Definition.AlwaysInvisible)
            {
                IsVisible = false;
            }

            IsFormulaToNameStringConverting = false;

            IsInitializing = false;
        }

        protected override void OnDispose()
        {
            // Disposing the unfiltered items covers the filtered ones too, since both lists hold
            // the same instances.
            foreach (EnumValueViewModel evm in UnfilteredValues)
            {
                evm.Dispose();
            }
            Definition.Dispose();

            base.OnDispose();
        }
        #endregion
        #region Defaults and Caching

        /// <summary>
        /// This may be shared by the caller across arguments; entries are keyed by
        /// Definition.ValueCacheKey.
        /// </summary>
        private ArgumentValueCache ArgumentValueCache { get; set; }

        /// <summary>
        /// Writes depot defaults to the defaults cache.
        /// </summary>
        private void SetupDefaults()
        {
            // Maintain boolean input, because we don't save for non-formula types
            WriteDefaults(false);
        }

        /// <summary>
        /// Forces the argument to revaluate and set depot defaults in the cache. 
        /// </summary>
        public void ForceResetDefaults()
        {
            // Discards whatever is cached for this key and recomputes it from the definition and
            // the current filter, without applying it; call UseDefaults to show the result.
            WriteDefaults(true);
        }

        /// <summary>
        /// Depending on the passed in <paramref name="overwriteExistingEntry"/>, 
        /// writes depot defaults to the locally-stored defaults cache. 
        /// </summary>
        /// <param name="overwriteExistingEntry">True to write over existing cache entry, or false to only empty cache</param>
        private void WriteDefaults(bool overwriteExistingEntry)
        {
            // Read leaves entry null when the key is absent. A new entry is built only in that
            // case or when overwriting.
            ArgumentValueCacheEntry entry;
            ArgumentValueCache.Read(Definition.ValueCacheKey, out entry);

            if (entry == null || overwriteExistingEntry)
            {
                entry = new ArgumentValueCacheEntry();
                SetDefaults(entry);
                ArgumentValueCache.Write(Definition.ValueCacheKey, entry);
            }
        }

        /// <summary>
        /// Resets the Dynamic Enum list and sets the defaults.
        /// </summary>
        public void ResetDefaults()
        {
            // Revert "Harmless" hack, at this point we no longer want the dynamic group to shift when the separator is selected.
            for (int i = 0; i < UnfilteredValues.Count; i++)
            {
                // Custom items come only from the lookup dialog. The i-- after RemoveAt keeps the
                // index on the element that shifted into the removed slot.
                if (UnfilteredValues[i].IsCustom)
                {
                    UnfilteredValues.RemoveAt(i--);
                }
            }
            for (int i = 0; i < FilteredValues.Count; i++)
            {
                if (FilteredValues[i].IsCustom)
                {
                    FilteredValues.RemoveAt(i--);
                }
            }
            // Unlocking reruns UpdateResult but saves nothing.
            Locked = false;

            // Unlike WriteDefaults, this always rewrites the defaults, reusing the existing entry
            // object when there is one.
            ArgumentValueCacheEntry entry;
            ArgumentValueCache.Read(Definition.ValueCacheKey, out entry);
            if (entry == null)
            {
                entry = new ArgumentValueCacheEntry();
            }

            SetDefaults(entry);
            ArgumentValueCache.Write(Definition.ValueCacheKey, entry);
        }

        /// <summary>
        /// Reads the definition and sets the default output on the passed in <paramref name="entry"/>.
        /// </summary>
        /// <param name="entry"></param>
        private void SetDefaults(ArgumentValueCacheEntry entry)
        {
            // When every value is visible, the definition default (or empty) is used with index
            // -1. When master filtering has hidden some values, the first visible output with
            // index 0 is the fallback. A definition default that matches a visible output then
            // overrides both.
            if (FilteredValues.Count > 0)
            {
                // Dynamic enum default validation = check FilteredValues - if filtered=unfiltered, say valid else set to first enum value
                if (FilteredValues.Count == UnfilteredValues.Count)
                {
                    entry.DefaultValue = Definition.DefaultValue ?? _defaultOutput;
                    entry.DefaultIndex = -1;
                }
                else
                {
                    entry.DefaultValue = FilteredValues[0].Output;
                    entry.DefaultIndex = 0;
                }

                // Both branches clear CellReference, so an entry written here never holds a
                // reference. UseDefaults relies on this when it resets and reads again.
                entry.CellReference = null;
                EnumValueViewModel first = null;
                bool isFirstValueDifferent = false;

                // Example: visible outputs [X, Y, Y], definition default Y and definition index 2.
                // Y matches twice and index 2 is in range, so the entry gets Y with index 2, the
                // third item. With index -1 it would take the first Y at its unfiltered position,
                // 1. A default matching no visible output keeps the fallback set above.
                if (Definition.DefaultValue != null)
                {
                    for (int i = 0; i < FilteredValues.Count; i++)
                    {
                        if (FilteredValues[i].Output == Definition.DefaultValue)
                        {
                            if (first == null)
                            {
                                first = FilteredValues[i];
                            }
                            else
                            {
                                isFirstValueDifferent = true;
                            }
                        }
                    }

                    // set default index to the unfiltered default index if the displayed value is over encompassing and shared between more than one other value. 
                    if (isFirstValueDifferent && Definition.DefaultIndex >= 0 && Definition.DefaultIndex < UnfilteredValues.Count)
                    {
                        entry.DefaultValue = UnfilteredValues[Definition.DefaultIndex].Output;
                        entry.DefaultIndex = Definition.DefaultIndex;
                    }
                    else if (first != null)
                    {
                        entry.DefaultValue = first.Output;
                        entry.DefaultIndex = UnfilteredValues.IndexOf(first);
                    }
                }
            }
            else
            {
                entry.DefaultValue = Definition.DefaultValue ?? _defaultOutput;
                entry.DefaultIndex = -1;
                entry.CellReference = null;
            }
        }

        /// <summary>
        /// Sets the output value to what is cached in the value cache.
        /// </summary>
        public void UseDefaults()
        {
            ArgumentValueCacheEntry entry;
            ArgumentValueCache.Read(Definition.ValueCacheKey, out entry);

            // With no entry, the first visible item is selected, or nothing when the list is
            // empty.
            if (entry == null)
            {
                if (FilteredValues.Count > 0)
                {
                    CurrentItem = FilteredValues[0];
                }
            }
            else if (entry.CellReference != null)
            {
                // A cached reference restores both its expression object and its text. One with an
                // empty expression is replaced by fresh defaults. Because SetDefaults clears
                // CellReference, the second UseDefaults call takes another branch, provided the
                // cache returns what was written.
                if (!string.IsNullOrEmpty(entry.CellReference.Expression))
                {
                    Reference = entry.CellReference;
                    CurrentValue = entry.CellReference.Expression;
                }
                else
                {
                    ResetDefaults();
                    UseDefaults();
                }
            }
            else
            {
                // Several items may share one output. Example: outputs [X, Y, Y] with Y cached at
                // index 2. The item at unfiltered index 2 is chosen if it is still visible and its
                // output is Y; otherwise the first Y is chosen. A cached value that matches no
                // item is set as free text.
                EnumValueViewModel first = null;
                bool multipleMatches = false;
                foreach (EnumValueViewModel value in FilteredValues)
                {
                    if (value.Output == entry.DefaultValue)
                    {
                        if (first != null)
                        {
                            multipleMatches = true;
                        }
                        else
                        {
                            first = value;
                        }
                    }
                }

                if (first != null)
                {
                    if (multipleMatches && entry.DefaultIndex >= 0 && entry.DefaultIndex < UnfilteredValues.Count)
                    {
                        if (first.Output == UnfilteredValues[entry.DefaultIndex].Output && FilteredValues.Contains(UnfilteredValues[entry.DefaultIndex]))
                        {
                            CurrentItem = UnfilteredValues[entry.DefaultIndex];
                        }
                        else
                        {
                            CurrentItem = first;
                        }
                    }
                    else
                    {
                        CurrentItem = first;
                    }
                }
                else
                {
                    CurrentValue = entry.DefaultValue;
                }
            }

            FillInPlaceholder();

            // ResultsReset fires after the value has been applied but before the final
            // UpdateResult.
            ResultsReset?.Invoke(this, EventArgs.Empty);

            // The setters already ran UpdateResult. This call also covers the case where no setter
            // ran, such as an empty list with no cached entry.
            UpdateResult();
        }

        /// <summary>
        /// Writes current argument value out to value cache, unless Locked.
        /// </summary>
        private void SaveDefaults()
        {
            // A locked argument leaves no cache entry, so the next instance falls back to the
            // definition defaults.
            if (Locked)
            {
                ArgumentValueCache.Remove(Definition.ValueCacheKey);
            }
            else
            {
                var args = new ArgumentValueCacheEntry();
                // A reference stores both the expression object and its text. An enum choice
                // stores its output plus its unfiltered position, which tells apart items with
                // duplicate outputs. Anything else stores the raw text.
                if (IsReference)
                {
                    args.CellReference = Reference;
                    args.DefaultValue = Reference.Expression;
                }
                else if (CurrentItem != null)
                {
                    args.DefaultValue = CurrentItem.Output;
                    args.DefaultIndex = UnfilteredValues.IndexOf(CurrentItem);
                }
                else
                {
                    args.DefaultValue = CurrentValue;
                }

                ArgumentValueCache.Write(Definition.ValueCacheKey, args);
            }
        }
        #endregion
        #region Private Mechanics

        private void FillInPlaceholder()
        {
            // Only formula arguments get the placeholder, and only when the value is exactly
            // empty.
            if (Definition.IsFormula && CurrentValue == "")
            {
                IsPlaceholder = true;
            }
        }

        /// <summary>
        /// Sets Value to current value. This is typically the display value, but could be the cell address or "mcode formula".
        /// </summary>
        private void UpdateResult()
        {
            // A locked value is emitted exactly as typed: no reference lookup, no upper-casing and
            // no quote doubling.
            if (Locked)
            {
                IsReference = false;
                ReferenceValue = "";
                ReferenceName = "";
                StoredReference = "";
                CurrentOutput = CurrentValue;
                return;
            }

            if (CanReference)
            {
                // The text is handed to the reference expression, which decides whether it is a
                // reference and what it resolves to. The flag, value and name are then copied from
                // it.
                Reference.SetExpression(CurrentValue);

                IsReference = Reference.IsReference;
                ReferenceValue = Reference.ReferenceValue;
                ReferenceName = Reference.ReferencePart;

                // Save the reference value if it applies to another doc. Used for instance, by the ApwReferenceControlModel. 
                if (IsReference && !Reference.IsReferenceValidCrossDocuments)
                {
                    // Keeping the text lets UpdateReferenceValue restore it later. It is cleared
                    // in every other branch, including the locked one.
                    StoredReference = CurrentValue;
                }
                else
                {
                    StoredReference = "";
                }
            }
            else
            {
                IsReference = false;
                ReferenceValue = "";
                ReferenceName = "";
                StoredReference = "";
            }

            if (IsReference)
            {
                CurrentOutput = Reference.EscapedExpression;
            }
            else if (CurrentItem != null)
            {
                // The default comparison ignores case. With DoNotShowArgWithDefaultValue, an item
                // whose output equals the default produces empty output, so the argument can be
                // left out.
                if (Definition.DoNotShowArgWithDefaultValue && Definition.DefaultValue != null && CurrentItem.Output.ToUpper() == Definition.DefaultValue.ToUpper())
                {
                    CurrentOutput = string.Empty;
                }
                else
                {
                    string output = CurrentItem.Output;

                    if (IsExcelEscaped)
                    {
                        // With Excel escaping, each double quote is doubled, so a"b becomes a""b.
                        output = output.Replace("\"", "\"\"");
                    }

                    CurrentOutput = output;
                }
            }
            else if (CurrentValue != null)
            {
                // Free text is upper-cased unless it equals the default or external arguments are
                // in use. Example: total with default Sum becomes TOTAL, and with escaping, say
                // "a" becomes SAY ""A"".
                bool isDefaultValue = Definition.DefaultValue != null && CurrentValue.ToUpper() == Definition.DefaultValue.ToUpper();
                if (Definition.DoNotShowArgWithDefaultValue && isDefaultValue)
                {
                    CurrentOutput = string.Empty;
                }
                else
                {
                    string output = CurrentValue;

                    if (!isDefaultValue && !FormulaFactory.IsUsingExternalArguments)
                    {
                        output = output.ToUpper();
                    }

                    if (IsExcelEscaped)
                    {
                        output = output.Replace("\"", "\"\"");
                    }

                    // Upper-casing turned the placeholder into "SELECT FORMULA"; this line
                    // restores "Select Formula".
                    output = output.Replace(_upperCasePlaceholderText, _placeholderText);

                    CurrentOutput = output;
                }
            }
            else
            {
                CurrentOutput = string.Empty;
            }

            // Clearing MasterValues makes the next SetMasterValue call with a non-empty list see a
            // different count. It then re-filters even if the master values are the same as
            // before.
            ClearMasterValueCache();

            OnPropertyChanged(nameof(CurrentEvaluatedOutput));
        }

        /// <summary>
        /// If the output is surrounded by quotes, this function strips the
        /// quotes out.  However, if the output is within a reference, we
        /// want to keep the quotes.
        /// </summary>
        public void TrimQuotes()
        {
            // For a reference, only the quotes outside the "&...&" joint are removed. Example:
            // "ab"&A1&"cd" gives open 3 and close 7+2=9. The first part "ab becomes ab, the second
            // part cd" becomes cd, and the joint "&A1& is kept, so the result is ab"&A1&"cd.
            bool wasReference = false;
            if (IsReference)
            {
                int referenceOpen = ProcessedOutput.IndexOf("\"&");
                int referenceClose = ProcessedOutput.IndexOf("&\"") + 2; // +2 to include the two characters

                // ProcessedOutput sould be formartted as follows: "[stuff]""&ref&""[moreStuff]"
                if (referenceOpen >= 0 && referenceClose > referenceOpen && (ProcessedOutput.Length - referenceClose) >= 0)
                {
                    string first = ProcessedOutput.Substring(0, referenceOpen);
                    string second = ProcessedOutput.Substring(referenceClose, ProcessedOutput.Length - referenceClose);
                    string reference = ProcessedOutput.Substring(referenceOpen, referenceClose - referenceOpen);
                    first = first.Replace("\"", "");
                    second = second.Replace("\"", "");

                    ProcessedOutput = first + reference + second;
                    wasReference = true;
                }
            }

            if (!wasReference)
            {
                // Without a recognised joint, every double quote is removed, so "abc" becomes abc.
                ProcessedOutput = ProcessedOutput.Replace("\"", "");
            }
        }
        #endregion
        #region Default from ActiveCell

        /// <summary>
        /// Finds a match in This argument's values to the recognized text and assigns it if found.
        /// </summary>
        /// <param name="searchString"></param>
        public void UseSearchStringDefault(string searchString)
        {
            try
            {
                // Example: the search "net sales" gives the tokens (NET) and (SALES) and the
                // padded string " NET SALES ". An item displayed as "Net Sales" matches as a whole
                // phrase, while "Revenue (NET)" matches through a token. Only the first matching
                // visible item is taken.
                searchString = searchString.ToUpper();

                // myStrings are delimited by white space
                string[] myStrings = searchString.Split(' ');

                // parenthesize them
                for (int i = 0; i < myStrings.Count(); i++)
                {
                    myStrings[i] = $"({myStrings[i]})";
                }
                searchString = $" {searchString} ";

                foreach (EnumValueViewModel value in FilteredValues)
                {
                    if (!string.IsNullOrEmpty(value.Display))
                    {
                        bool hasOutput = !string.IsNullOrEmpty(value.Output);

                        string upperCaseDisplay = value.Display.ToUpper();
                        string upperCaseOutput = hasOutput ? value.Output.ToUpper() : "";

                        // Whole-phrase matching relies on the spaces added around both sides, so
                        // NET does not match inside NETWORK.
                        bool foundMatch = searchString.Contains($" {upperCaseDisplay} ") ||
                            (hasOutput && searchString.Contains($" {upperCaseOutput} "));

                        if (!foundMatch)
                        {
                            foreach (string subString in myStrings)
                            {
                                // Token matching looks for the word in parentheses inside the
                                // item's own text, so only items such as "Revenue (NET)" match on
                                // a single word.
                                foundMatch = upperCaseDisplay.Contains(subString) || (hasOutput && upperCaseOutput.Contains(subString));
                                if (foundMatch)
                                {
                                    break;
                                }
                            }
                        }

                        if (foundMatch)
                        {
                            // we are about to set the output value, so don't cache this instance as a default choice. 
                            IsSetBySearchString = true;
                            CurrentItem = value;
                            UpdateResult();
                            IsSetBySearchString = false;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as a null search string, is logged and not rethrown.
                TPLogger.Error(ex);
            }
        }
        #endregion
        #region Master Value Stuff

        /// <summary>
        /// Set's the current Master Value. The 0'th element of the <paramref name="masterValues"/>
        /// list is the master argument. VisibleOn and EnabledOn strings are filtered using this
        /// argument's value anywhere in the Master Values collection.  
        /// </summary>
        /// <param name="masterValues"></param>
        private List<string> MasterValues { get; set; }

        private void ClearMasterValueCache()
        {
            // Called from every UpdateResult.
            MasterValues.Clear();
        }

        public void SetMasterValue(List<string> masterValues)
        {
            // The list is re-filtered only when the new one differs in count or in any element by
            // ordinal string equality; an equal list is ignored. The values are copied, so later
            // changes to the caller's list have no effect.
            if (ShouldDisableMasterProcessing)
            {
                return;
            }

            bool differentMasterValues = false;
            if (MasterValues == null || MasterValues.Count != masterValues.Count)
            {
                differentMasterValues = true;
            }
            else
            {
                for (int i = 0; i < masterValues.Count; i++)
                {
                    if (masterValues[i] != MasterValues[i])
                    {
                        differentMasterValues = true;
                        break;
                    }
                }
            }
            if (differentMasterValues)
            {
                if (MasterValues == null)
                {
                    MasterValues = new List<string>();
                }
                MasterValues.Clear();
                MasterValues.InsertRange(0, masterValues);
                FilterByMaster();
            }
        }

        private void FilterByMaster()
        {
            // Enabled / Visible
            if (string.IsNullOrEmpty(Definition.EnabledOn))
            {
                IsEnabled = true;
            }
            else
            {
                IsEnabled = (BooleanEvaluator.Evaluate(Definition.EnabledOn, MasterValues));
            }

            if (string.IsNullOrEmpty(Definition.VisibleOn))
            {
                IsVisible = true;
            }
            else
            {
                IsVisible = BooleanEvaluator.Evaluate(Definition.VisibleOn, MasterValues);
            }

            // Enum arguments re-filter their list. Other arguments that are shown but disabled go
            // back to their defaults.
            if (Definition.IsEnum)
            {
                FilterValues();
            }
            else
            {
                if (IsVisible && !IsEnabled)
                {
                    // Reset to defaults.
                    ResetDefaults();
                    UseDefaults();
                }
            }
        }

        private void FilterValues()
        {
            // A hidden argument keeps its list and selection unchanged.
            if (!IsVisible)
            {
                return;
            }
            

            var setToVisible = new List<EnumValueViewModel>();
            var setToInvisible = new List<EnumValueViewModel>();

            for (int i = 0; i < UnfilteredValues.Count; i++)
            {
                // string.IsNullOrEmpty(UnfilteredValues[i].VisibleOn) - support legacy conditional where EnabledOn = VisibleOn
                if (string.IsNullOrEmpty(UnfilteredValues[i].VisibleOn) || BooleanEvaluator.Evaluate(UnfilteredValues[i].VisibleOn, MasterValues))
                {
                    setToVisible.Add(UnfilteredValues[i]);
                }
                else
                {
                    setToInvisible.Add(UnfilteredValues[i]);
                }
            }

            // Find where we can insert the new ListView item.
            int insertAt = 0;
            // Example: unfiltered [A, B, C], filtered [A, C], and B is now visible. A is present,
            // so insertAt becomes 1; B is inserted at 1; C is present, giving [A, B, C]. This
            // keeps FilteredValues in unfiltered order, given that it was already in that order.
            for (int i = 0; i < UnfilteredValues.Count; i++)
            {
                // if already in there pass over
                if (FilteredValues.Contains(UnfilteredValues[i]))
                {
                    insertAt++;
                }
                else if (setToVisible.Contains(UnfilteredValues[i]))
                {
                    FilteredValues.Insert(insertAt, UnfilteredValues[i]);
                    insertAt++;
                }
            }

            // Items now hidden are removed here. If CurrentItem was one of them, the checks below
            // pick a replacement when the argument is enabled.
            for (int i = 0; i < UnfilteredValues.Count; i++)
            {
                if (setToInvisible.Contains(UnfilteredValues[i]) && FilteredValues.Contains(UnfilteredValues[i]))
                {
                    FilteredValues.Remove(UnfilteredValues[i]);
                }
            }

            // These two lists are rebuilt on each read, so their notices are raised by hand.
            OnPropertyChanged(nameof(FilteredOutputValues));
            OnPropertyChanged(nameof(FilteredDisplayValues));

            bool isCurrentItemContained = false;
            // With no selection, the argument still counts as valid when it holds a reference, or
            // when it is free text on an argument with no enum values. It also counts when its
            // output matches a visible item ignoring case, and that item is then selected.
            if (CurrentItem == null)
            {
                if (IsReference)
                {
                    isCurrentItemContained = true;
                }
                else if (UnfilteredValues.Count == 0 && CurrentItem == null && !string.IsNullOrEmpty(CurrentValue))
                {
                    isCurrentItemContained = true;
                }
                else
                {
                    foreach (EnumValueViewModel value in FilteredValues)
                    {
                        if (CurrentOutput.ToUpper() == value.Output.ToUpper())
                        {
                            isCurrentItemContained = true;
                            CurrentItem = value;
                            break;
                        }
                    }
                }
            }

            // A disabled enum always goes back to its defaults, whatever was selected.
            if (!IsEnabled)
            {
                // Reset to defaults. 
                ResetDefaults();
                UseDefaults();
            }
            else if (!isCurrentItemContained)
            {
                // OPEX-10064: Do not bother setting the displayed value or current item if we're currently listed as a reference.
                if (CurrentItem == null || !FilteredValues.Contains(CurrentItem))
                {
                    // Otherwise the text is matched exactly against the visible displays, and
                    // failing that the first visible item is taken. With nothing visible, both the
                    // selection and the text are cleared.
                    if (FilteredValues.Count > 0)
                    {
                        bool found = false;
                        foreach (EnumValueViewModel value in FilteredValues)
                        {
                            if (value.Display == CurrentValue)
                            {
                                CurrentItem = value;
                                found = true;
                                break;
                            }
                        }
                        if (!found)
                        {
                            CurrentItem = FilteredValues[0];
                        }
                    }
                    else
                    {
                        CurrentItem = null;
                        CurrentValue = "";
                    }
                }
            }
        }

        /// <summary>
        /// Returns the master value for the current value. The current value may be longer than the master value
        /// If the value being used is supposed to be a reference to something else. For example, if 
        /// the reference cell has an output value of "Column1" the master value for "Column1" should 
        /// be returned (which may be different values).
        /// </summary>
        public string MasterValue
        {
            get
            {
                // For a reference, the resolved value is matched to an item's output ignoring
                // case, and that item's MasterValue is returned. With no match, the upper-cased
                // resolved value itself is returned.
                if (IsReference)
                {
                    string referenceValueUpper = ReferenceValue.ToUpper();
                    foreach (EnumValueViewModel value in UnfilteredValues)
                    {
                        if (value.Output.ToUpper() == referenceValueUpper)
                        {
                            referenceValueUpper = value.MasterValue;
                            break;
                        }
                    }

                    return referenceValueUpper;
                }

                return CurrentItem != null ? CurrentItem.MasterValue : CurrentValue;
            }
        }
        #endregion
        #region Referencing

        /// <summary>
        /// Set in the constructor and in UpdateMode.
        /// </summary>
        public bool CanReference { get; private set; }

        public bool IsModeReferenceable => _mode.CanReference;

        /// <summary>
        /// Comes from the mode, or from a cached entry in UseDefaults. Its type decides
        /// CanCellReference and CanApwReference.
        /// </summary>
        private IReferenceExpression Reference { get; set; }

        public bool CanCellReference => CanReference && Reference is SingleCellReferenceExpression;

        public bool CanApwReference => CanReference && Reference is ApwReferenceExpression;

        public bool IsReference { get; private set; }

        /// <summary>
        /// A list input is offered whenever any value is visible; otherwise raw text is used.
        /// </summary>
        public ReferenceValueInputTypes ReferenceValueInputType => FilteredDisplayValues.Count > 0 ? ReferenceValueInputTypes.List : ReferenceValueInputTypes.RawText;

        public string ReferenceValue { get; private set; }

        /// <summary>
        /// Holds the text of a reference that is not valid across documents, so it can be put back
        /// later; otherwise it is empty.
        /// </summary>
        public string StoredReference { get; private set; }

        public string ReferenceName
        {
            get
            {
                return _referenceName;
            }
            private set
            {
                _referenceName = value;
                OnPropertyChanged(nameof(ReferenceName));
            }
        }

        public void UpdateReferenceValue()
        {
            try
            {
                // Assigning CurrentValue reruns UpdateResult, and that is what re-evaluates the
                // reference.
                if (IsReference)
                {
                    // first re-evaluate to get a potentially updated expression
                    if (!Reference.IsValid)
                    {
                        // if it is not valid, trim the reference from the expression and evaluate again.
                        string storedReference = StoredReference;
                        // StoredReference is saved around this assignment because UpdateResult,
                        // now seeing plain text, would clear it.
                        CurrentValue = ReferenceValue;
                        StoredReference = storedReference;
                    }
                    else
                    {
                        // A valid reference is re-read, so a changed expression (for example after
                        // toggling anchoring) becomes the text. An empty expression resets the
                        // argument to its defaults.
                        string expression = Reference.Expression;
                        if (!string.IsNullOrEmpty(expression))
                        {
                            CurrentValue = expression;
                        }
                        else
                        {
                            ResetDefaults();
                            UseDefaults();
                        }
                    }
                }
                else if (Reference != null && !Reference.IsReferenceValidCrossDocuments && !string.IsNullOrEmpty(StoredReference) && Reference.IsPotentialExpressionValid(StoredReference))
                {
                    // When the text is no longer a reference, the stored text is put back if the
                    // expression object reports it valid now.
                    CurrentValue = StoredReference;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void UpdateMode(ModeBase mode)
        {
            // Passing the same mode object does nothing. A new mode brings a new Reference, which
            // UpdateResult then fills from CurrentValue.
            if (_mode == mode)
            {
                return;
            }

            _mode = mode;

            CanReference = IsModeReferenceable && Definition.CanReference && !Definition.IsUnknown;

            Reference = mode.GetReferenceExpression();
            UpdateResult();
        }

        public void ToggleAnchoring()
        {
            // ToggleForm changes the reference in place, and UpdateReferenceValue then copies its
            // expression back into CurrentValue.
            Reference.ToggleForm();
            UpdateReferenceValue();
        }

        private void HandleApwSelectReference(object o)
        {
            // Command parameters that are not a ReferenceUpdate are ignored, as are updates with a
            // blank reference name.
            ReferenceUpdate update = o as ReferenceUpdate;
            if (update == null)
            {
                return;
            }

            if (!string.IsNullOrWhiteSpace(update.Reference.Name))
            {
                // Formulas always start with = so it is safe to use $cellname
                CurrentValue = $"={update.Reference.Name}";
            }
        }
        #endregion
        #region Cell Ref Picker

        public void LaunchLookupDialogAsync()
        {
            // Routes the dialog result to SetLookupDialogResult, which selects the item it
            // receives.
            LaunchLookupDialogAsync(SetLookupDialogResult);
        }

        public void LaunchCellRefPickerAsync()
        {
            try
            {
                // The picker is shown modeless. Its owner is the hosting form in single-document
                // mode, or a wrapper of the Excel window otherwise, and the result arrives through
                // the Closed handler. When no application is available, the form is never shown.
                SidebarCellRefPicker f = new SidebarCellRefPicker(false)
                {
                    Text = Definition.Label
                };
                f.Closed += CellRefPickerForm_Closed;

                if (AppDependentObjectFactory.IsAppAvailable)
                {
                    if (Globals.OfficeApplication.IsSingleDocumentInterface)
                    {
                        f.Show(Globals.HostingForm);
                    }
                    else
                    {
                        WindowWrapper window = AppDependentObjectFactory.NewExcelWindowWrapper();
                        f.Show(window);
                    }

                    // An existing reference is passed in as the starting selection.
                    if (IsReference)
                    {
                        f.Initialize(CurrentValue);
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void CellRefPickerForm_Closed(object sender, EventArgs e)
        {
            try
            {
                // A blank address leaves the value untouched. A chosen address is set as the text
                // and then re-evaluated as a reference. The handler detaches itself after handling
                // a close.
                CellRefPickerForm f = sender as CellRefPickerForm;
                if (f != null)
                {
                    if (!string.IsNullOrWhiteSpace(f.SelectedCellAddress))
                    {
                        CurrentValue = f.SelectedCellAddress;
                        UpdateReferenceValue();
                    }
                    f.Closed -= CellRefPickerForm_Closed;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion
        #region Lookup Dialog

        /// <summary>
        /// Receives the item to select once the lookup results are merged. It can be null when the
        /// dialog returned an empty list.
        /// </summary>
        public delegate void SetLookupDialogResultsDelegate(EnumValueViewModel value);

        public void LaunchLookupDialogAsync(SetLookupDialogResultsDelegate setLookupDialogResultsDelegate)
        {
            // Without a dialog URL, nothing is shown and nothing changes.
            if (!string.IsNullOrEmpty(Definition.LookupDialogUrl))
            {
                LaunchHtmlLookupDialogAsync(setLookupDialogResultsDelegate);
            }
        }

        private void LaunchHtmlLookupDialogAsync(SetLookupDialogResultsDelegate setLookupDialogResultsDelegate)
        {
            try
            {
                // The dialog receives the serialized lookup options and the current output as two
                // strings. Only a reply of exactly one string is used, parsed as a JSON list of
                // EnumValue.
                string[] retVal = HtmlDialogHelper.LaunchHtmlDialog(Definition.LookupDialogUrl,
                    new[] { JsonConvert.SerializeObject(Definition.LookupDialogOptions), CurrentOutput });
                if (retVal != null && retVal.Length == 1)
                {
                    var retVals = JsonConvert.DeserializeObject<List<EnumValue>>(retVal[0]);
                    AddLookupDialogResults(retVals, setLookupDialogResultsDelegate);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returned values are matched to visible items by exact Display. A match has its Output
        /// replaced in place, and so does the first unfiltered item with the same Display. A new
        /// value is added to both lists as custom, so ResetDefaults can remove it later.
        /// </summary>
        private void AddLookupDialogResults(List<EnumValue> retVals, SetLookupDialogResultsDelegate setLookupDialogResultsDelegate)
        {
            try
            {
                EnumValueViewModel first = null;
                foreach (EnumValue inValue in retVals)
                {
                    EnumValueViewModel value = new EnumValueViewModel(inValue);
                    if (first == null)
                    {
                        first = value;
                    }

                    // See if the value already exists in the Filtered list and if so, replace it's output text
                    // with whatever was returned from the dialog
                    bool existsInFilteredList = false;
                    foreach (EnumValueViewModel enumValue in FilteredValues)
                    {
                        if (enumValue.Display == value.Display)
                        {
                            enumValue.Output = value.Output;
                            first = enumValue;
                            existsInFilteredList = true;
                            break;
                        }
                    }

                    if (existsInFilteredList)
                    {// See if value already exists in the Unfiltered List and replace its Output text as well

                        foreach (EnumValueViewModel enumValue in UnfilteredValues)
                        {
                            if (enumValue.Display == value.Display)
                            {
                                enumValue.Output = value.Output;
                                break;
                            }
                        }
                    }
                    else
                    {
                        value.IsCustom = true;
                        UnfilteredValues.Add(value);
                        FilteredValues.Add(value);
                    }
                }

                // The item passed on is the last returned value that matched an existing item. If
                // none matched it is the first returned value, and for an empty list it is null.
                setLookupDialogResultsDelegate(first);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void SetLookupDialogResult(EnumValueViewModel value)
        {
            CurrentItem = value;
        }
        #endregion
    }
}
