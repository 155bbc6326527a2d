/*
 * Keeps the pane's list of identifiers and the state that goes with it. Entries come in through
 * AddIdentifier, either directly or through subscribers of IdentifierEnterRequest. AddIdentifier
 * rejects duplicates, splits multi-cell references into at most 25 single-cell entries, and wires
 * each entry's Removed and Changed events back to this class. Every change to the collection or to
 * an entry raises IdentifiersChanged, which also refreshes ShowWarning. Reference updates are
 * applied by matching each entry's ReferenceOutput, and the save-as-portfolio command sends member
 * IDs to an HTML dialog. Access to Identifiers goes through IdentifiersLock, and most failures are
 * logged rather than rethrown.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using System.Collections.ObjectModel;
using System.Globalization;

using Newtonsoft.Json;

using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using ReferenceManagerWrapper = BelreVo.Utilities.Office.ReferenceManagerWrapper;

using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;

using Resources = BelreVo.TaskPane.Panes.Insert.Properties.Resources;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// Exposes the identifier list to the pane and to other components through IIdentifierProvider.
    /// The current mode is read from the options and is refreshed only by UpdateMode.
    /// </summary>
    public class IdentifierListViewModel : ViewModelBase, IIdentifierProvider
    {
        /// <summary>
        /// Guards Identifiers. Add, remove, clear, send, reference updates and portfolio saving all
        /// take it. It is public, so outside code can hold the same lock while reading the
        /// collection.
        /// </summary>
        public object IdentifiersLock = new object();
        private string _idLookupTypeArgs;
        private Dictionary<string, string> _idLookupArgs;
        private bool _showWarning;

        private string _quickPortfolioSyvarel;
        private bool _hideQuickPortfolio;
        private string _saveAsPortfolioUrl;
      
        /// <summary>
        /// The most cells a multi-cell reference is expanded into, and the count above which
        /// ShowWarning turns on.
        /// </summary>
        private const int MaxFdsCodeIdentifiers = 25;
        private static readonly string IdentifierLimitString = "To save calculation time, only the first " + MaxFdsCodeIdentifiers.ToString() + " cells will be referenced.";
        /// <summary>
        /// Lists longer than this count are reported by IsOverIdentifiersThreshold; a list of
        /// exactly this size is not.
        /// </summary>
        private const int IdSlowdownThreshold = 100;

        public ObservableCollection<IdentifierViewModel> Identifiers { get; set; }

        public string IdLookupTypeArgs {
            get => _idLookupTypeArgs;
            set {
                _idLookupTypeArgs = value;
                OnPropertyChanged(nameof(IdLookupTypeArgs));
            }
        }

        public Dictionary<string, string> IdLookupArgs{
            get => _idLookupArgs;
            set {
                _idLookupArgs = value;
                OnPropertyChanged(nameof(IdLookupArgs));
            }
        }


        public string Header {
            get {
                return Resources.IdentifierListHeader;
            }
        }

        public bool UseSingleIdentifierMode { get; set; }

        public bool HasTooManyIdentifiers {
            get {
                // True only when strictly more than 25 entries are present: 25 gives false and 26
                // gives true.
                return ((MaxFdsCodeIdentifiers < Identifiers.Count));
            }
        }

        public bool ShowWarning {
            get { return _showWarning; }
            set {
                _showWarning = value;
                OnPropertyChanged(nameof(ShowWarning));
            }
        }

        public string UserIdentifierLimitWarningString {
            get {
                return "=FDS codes can be inserted for up to " + MaxFdsCodeIdentifiers.ToString() + " identifiers at a time. Select " + MaxFdsCodeIdentifiers.ToString() + " or fewer identifiers to access the Data Items section. Then insert the =FDS codes and copy/paste in Excel as necessary.";
            }
        }

        public string IdSlowDownWarningString
        {
            get
            {
                return "It may take a minute to load all of these identifiers into Sidebar. Do you still want to add them?";
            }
        }

        public double LanguageDependentFontSize
        {
            get
            {
                // A null culture, or any culture other than Japanese, falls through to the default
                // size.
                if (Resources.Culture != null && Resources.Culture.Equals(CultureInfo.GetCultureInfo("ja")))
                {
                    return 10;
                }
                return 12;
            }
        }

        public event EventHandler IdentifiersChanged;
        public event EventHandler SendIdentifiersToExcel;
        public event EventHandler<ApwReferenceChangedEventArgs> ApwReferenceChanged;

        public class IdentifierEnterRequestEventArgs : EventArgs {
            public string Identifier { get; set; }
        }

        public event EventHandler<IdentifierEnterRequestEventArgs> IdentifierEnterRequest;

        public string QuickPortfolioSyvarel {
            get {
                return _quickPortfolioSyvarel;
            }
            set {
                _quickPortfolioSyvarel = value;
                OnPropertyChanged(nameof(QuickPortfolioSyvarel));
                // ShowSaveAsPortfolioLink depends on this value, so bindings to the link are told
                // to re-read as well.
                OnPropertyChanged(nameof(ShowSaveAsPortfolioLink));
            }
        }

        public bool HideQuickPortfolio {
            get {
                return _hideQuickPortfolio;
            }
            set {
                _hideQuickPortfolio = value;
                OnPropertyChanged(nameof(HideQuickPortfolio));
                // Also re-raises the link visibility, because single-identifier mode combined with
                // this flag hides the link.
                OnPropertyChanged(nameof(ShowSaveAsPortfolioLink));
            }
        }

        public string SaveAsPortfolioUrl {
            get {
                return _saveAsPortfolioUrl;
            }
            set {
                _saveAsPortfolioUrl = value;
                OnPropertyChanged(nameof(SaveAsPortfolioUrl));
                // The link visibility and SaveAsPortfolioHtmlDialogAvailable both read the URL, so
                // the link is re-evaluated here.
                OnPropertyChanged(nameof(ShowSaveAsPortfolioLink));
            }
        }

        // This property is used to know if we should attempt to get to the html dialog and hence indirectly decides which view to show on the UI for Save as portfolio
        private bool SaveAsPortfolioHtmlDialogAvailable {
            get {
                // In single identifier mode the dialog also needs QuickPortfolioSyvarel, because
                // LaunchHtmlSaveAsPortfolioDialog passes it on to LaunchQuickPortfolio.
                return !string.IsNullOrEmpty(SaveAsPortfolioUrl) && (!UseSingleIdentifierMode || !string.IsNullOrEmpty(QuickPortfolioSyvarel));
            }
        }

        public bool ShowSaveAsPortfolioLink {
            get {
                // In single-identifier mode, a hidden quick portfolio always hides the link,
                // whatever the other settings are.
                if (UseSingleIdentifierMode && HideQuickPortfolio) {
                    return false;
                }
                // Outside standalone Office the link shows regardless of the dialog settings.
                // Standalone users see it only when the HTML dialog can actually be launched.
                return !StandaloneUtilities.IsStandaloneOfficeUser() || (SaveAsPortfolioHtmlDialogAvailable);
            }
        }

        public IdentifierListViewModel(OptionsViewModel optionsViewModel)
        {
            try
            {
                _options = optionsViewModel;

                // Runs before Identifiers exists and only copies the mode from the options, so it
                // does not touch the collection.
                UpdateMode();

                Identifiers = new ObservableCollection<IdentifierViewModel>();
                // Adding, removing or clearing entries raises IdentifiersChanged through
                // NotifyChanged.
                Identifiers.CollectionChanged += Identifiers_CollectionChanged;

                // Subscribed here so the 25-entry warning is re-evaluated after every collection
                // or entry change.
                IdentifiersChanged += new EventHandler(UpdateMaxIdentifiersWarning);
                ShowWarning = false;
            }
            catch (Exception e)
            {
                // Construction failures are logged, and the object is left with whatever was set
                // before the exception.
                TPLogger.Error(e);
            }
        }

        private void Identifiers_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            NotifyChanged();
        }

        private ICommand _clearIdentifiersCommand;
        public ICommand ClearIdentifiersCommand {
            get {
                // The command is created once, on first access, so every binding receives the same
                // instance; the other commands below follow the same pattern.
                if (_clearIdentifiersCommand == null) {
                    _clearIdentifiersCommand = new RelayCommand((o) => {
                        ClearIdentifiers();
                    });
                }

                return _clearIdentifiersCommand;
            }
        }

        private bool _canSendToExcel = true;

        private ICommand _sendToExcelCommand;
        public ICommand SendToExcelCommand {
            get {
                if (_sendToExcelCommand == null) {
                    _sendToExcelCommand = new RelayCommand((o) => {
                        SendToExcel();
                    });
                }

                return _sendToExcelCommand;
            }
        }

        private ICommand _saveAsPortfolioCommand;
        public ICommand SaveAsPortfolioCommand {
            get {
                if (_saveAsPortfolioCommand == null) {
                    _saveAsPortfolioCommand = new RelayCommand((o) => {
                        SaveAsPortfolio();
                    });
                }

                return _saveAsPortfolioCommand;
            }
        }

        public bool HasIdentifiers {
            get {
                return (Identifiers.Count > 0);
            }
        }

        public bool IsOverIdentifiersThreshold(List<string> identifierList) {
            // A null list counts as under the threshold. For example, 100 entries return false and
            // 101 return true.
            if(identifierList == null || IdSlowdownThreshold >= identifierList.Count) {
                return false;
            }

            return true;
        }

        public void AddIdentifierThroughUI(string id) {
            // When a subscriber exists, the request is only forwarded and nothing is added here.
            // The subscriber is expected to enter the ID through its own path.
            if(IdentifierEnterRequest != null) {
                IdentifierEnterRequest(this, new IdentifierEnterRequestEventArgs() { Identifier = id });
            }
            else {
                // With no subscribers, the ID is added straight to the list so the request is not
                // lost.
                TPLogger.Warn("No subscribers to the ID enter request, so entering it through the ViewModel", null);
                AddIdentifier(id);
            }
        }

        public void AddIdentifier(string id)
        {
            try
            {
                // Null, empty or whitespace-only input is ignored without logging.
                if (string.IsNullOrWhiteSpace(id))
                    return;

                lock (IdentifiersLock)
                {
                    // Collects the existing IDs so that cells expanded from a range can also be
                    // checked against one another.
                    List<string> ids = new List<string>();
                    foreach (IdentifierViewModel vm in Identifiers)
                    {
                        // ID's MUST be unique (no dups - ie AAPL-US and AAPL-US)
                        if (vm.ID == id)
                            return;

                        // UNLESS one is a reference
                        if (id.StartsWith("=") && vm.IsSame(id.Trim(new char[] { '=' })))
                            return;

                        // Reached only when the new id matched neither check for this entry.
                        ids.Add(vm.ID);
                    }

                    // If cell referencing is enabled, expand multi-cell references with the prefix "=" into single cells
                    if ((IsCellReferencingEnabled) && id.Length > 0 && id[0] == '=' && ((ExcelApplication)Globals.ExcelApplication).IsMultiCellRange(id.Substring(1)))
                    {
                        string refersTo = id.Substring(1);
                        // Passes one more than the limit, so a range larger than 25 cells shows up
                        // as a count above 25.
                        List<string> addresses = ((ExcelApplication)Globals.ExcelApplication).GetRangeAddressList(refersTo, MaxFdsCodeIdentifiers + 1, true);
                        int addressCount = addresses.Count;
                        if (MaxFdsCodeIdentifiers < addressCount)
                        {
                            // Extra cells beyond the first 25 are dropped and the user is told
                            // once. For example, a range reported as 26 addresses keeps addresses
                            // 0 to 24.
                            addressCount = MaxFdsCodeIdentifiers;
                            FdsMessageBox.Show(IdentifierLimitString);
                        }

                        for (int i = 0; i < addressCount; i++)
                        {
                            string address = addresses[i];

                            IdentifierViewModel vm = new IdentifierViewModel(_mode);
                            vm.QuickPortfolioSyvarel = QuickPortfolioSyvarel;
                            vm.HideQuickPortfolio = HideQuickPortfolio;
                            // Each cell is entered as its own "=address" reference, so each entry
                            // tracks one cell.
                            vm.SetValue("=" + address);

                            // A cell is kept only if it produced an ID, that ID is not already
                            // listed or added earlier in this loop, and its reference key is not
                            // already present. Rejected entries are disposed, because they were
                            // created but never added.
                            if (vm.ID != string.Empty && !ids.Contains(vm.ID) && !HasCell(vm))
                            {
                                ids.Add(vm.ID);

                                Identifiers.Add(vm);
                                vm.Removed += IdentifierRemoved;
                                vm.Changed += IdentifierChanged;
                            }
                            else
                            {
                                vm.Dispose();
                            }
                        }
                    }
                    else if (!string.IsNullOrEmpty(id))
                    {
                        IdentifierViewModel vm = new IdentifierViewModel(_mode);
                        vm.QuickPortfolioSyvarel = QuickPortfolioSyvarel;
                        vm.HideQuickPortfolio = HideQuickPortfolio;
                        vm.SetValue(id);

                        // Plain identifiers are always added. References are added only when no
                        // existing entry points to the same cell.
                        if ((vm.IsReference && !HasCell(vm)) || !vm.IsReference)
                        {
                            //the capacity of the standalone UI sidebar is one identifier at a time
                            if (UseSingleIdentifierMode)
                            {
                                // Clears before adding, so the list ends up with only the new
                                // entry. ClearIdentifiers takes the same lock again, which does
                                // not block on the same thread.
                                ClearIdentifiers();
                            }
                            Identifiers.Add(vm);
                            // Hooks the entry so that its own removal request or change reaches
                            // this list.
                            vm.Removed += IdentifierRemoved;
                            vm.Changed += IdentifierChanged;
                        }
                        else
                        {
                            // Duplicate references are disposed because nothing else holds them.
                            vm.Dispose();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private bool HasCell(IdentifierViewModel vm)
        {
            // Matches by the new entry's ReferenceKey through each existing entry's IsSame. It is
            // called from AddIdentifier while the lock is already held.
            if (vm == null || Identifiers == null)
                return false;

            foreach (IdentifierViewModel identifierVM in Identifiers)
            {
                if (identifierVM.IsSame(vm.ReferenceKey))
                    return true;
            }

            return false;
        }

        public void RemoveIdentifier(IdentifierViewModel vm)
        {
            try
            {
                if (vm != null)
                {
                    lock (IdentifiersLock)
                    {
                        for (int i = 0; i < Identifiers.Count; i++)
                        {
                            // Compares by instance rather than by ID, so only this exact entry is
                            // removed, and only its first occurrence.
                            if (Identifiers[i] == vm)
                            {
                                // Handlers are detached before disposal so the disposed entry no
                                // longer calls back into this list.
                                vm.Removed -= IdentifierRemoved;
                                vm.Changed -= IdentifierChanged;
                                vm.Dispose();
                                Identifiers.RemoveAt(i);
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public void ClearIdentifiers()
        {
            try
            {
                lock (IdentifiersLock)
                {
                    foreach (IdentifierViewModel vm in Identifiers)
                    {
                        // Every entry is disposed before the collection is emptied. The single
                        // Clear then raises one collection-change notification.
                        vm.Dispose();
                    }

                    Identifiers.Clear();
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public void SendToExcel()
        {
            try
            {
                lock (IdentifiersLock)
                {
                    // Copies the delegate so a subscriber detaching during the call does not
                    // affect this invocation. Handlers run while the lock is held, so they see a
                    // stable list.
                    EventHandler handler = SendIdentifiersToExcel;
                    if (handler != null)
                    {
                        handler.Invoke(this, EventArgs.Empty);
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public bool CanSendToExcel {
            get => _canSendToExcel;
            set {
                // The change notification is raised only when the value actually changes.
                if (_canSendToExcel != value) {
                    _canSendToExcel = value;
                    OnPropertyChanged(nameof(CanSendToExcel));
                }
            }
        }

        public void UpdateReferences()
        {
            try
            {
                // Modes that cannot reference leave the entries untouched.
                if (!IsReferencingEnabled)
                    return;

                lock (IdentifiersLock)
                {
                    for (int i = 0; i < Identifiers.Count; i++)
                    {
                        // Each entry refreshes its own reference; the indexed loop runs under the
                        // lock.
                        Identifiers[i].UpdateReference();
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public void ReplaceReferences(ReferenceManagerWrapper.ReferenceUpdateInformation updateInformation)
        {
            try
            {
                if (!IsReferencingEnabled)
                    return;

                // Build a list of tuples of source address and destination address
                List<Tuple<string, string>> updateAddresses = new List<Tuple<string, string>>();
                // Turns each update into a pair of what an entry currently outputs and the value
                // it should be set to. Update types other than the two handled here are skipped.
                foreach (ReferenceManagerWrapper.ReferenceUpdate refUpdate in updateInformation.Updates)
                {
                    if (refUpdate.ReferenceAction == ReferenceManagerWrapper.ReferenceUpdate.UpdateTypes.Renamed)
                    {
                        // A rename matters only when the name itself changed. For example,
                        // renaming Tickers to Stocks maps "$Tickers" to "=Stocks".
                        if (refUpdate.IsNameChange)
                            updateAddresses.Add(Tuple.Create<string, string>("$" + refUpdate.OldReference.Name, "=" + refUpdate.Reference.Name));
                    }
                    else if (refUpdate.ReferenceAction == ReferenceManagerWrapper.ReferenceUpdate.UpdateTypes.RefersToChanged)
                    {
                        // When a name's target changes, entries showing "$Name" receive the name's
                        // new value directly.
                        updateAddresses.Add(Tuple.Create("$" + refUpdate.Reference.Name, refUpdate.Reference.Value));
                    }
                }
                // Returns early when nothing matched, so the lock is not taken without need.
                if (updateAddresses.Count == 0)
                    return;

                lock (IdentifiersLock)
                {
                    foreach (Tuple<string, string> updateAddress in updateAddresses)
                    {
                        foreach (IdentifierViewModel vm in Identifiers)
                        {
                            // Pairs are applied in list order against every entry, and an entry
                            // can be matched by more than one pair.
                            if (vm.ReferenceOutput == updateAddress.Item1)
                                vm.SetValue(updateAddress.Item2);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public int CellAddressMaxWidth {
            get {
                // A width of zero is reported when the mode cannot reference; otherwise the fixed
                // width of 500 is used.
                if (!IsReferencingEnabled)
                    return 0;

                return 500;
            }
        }

        public bool IsCellReferencingEnabled {
            get {
                // Cell and APW referencing are decided by the mode's reference type, so at most
                // one of the two is true.
                return _mode.ReferenceType == ModeBase.ReferenceTypes.Cell;
            }
        }

        public bool IsApwReferencingEnabled {
            get {
                return _mode.ReferenceType == ModeBase.ReferenceTypes.Apw;
            }
        }

        private bool IsReferencingEnabled {
            get {
                return _mode.CanReference;
            }
        }

        private OptionsViewModel _options;
        private ModeBase _mode;

        public void UpdateMode()
        {
            // Copies the options' current mode and re-raises the three public properties that read
            // it.
            _mode = _options.Mode;
            OnPropertyChanged(nameof(CellAddressMaxWidth));
            OnPropertyChanged(nameof(IsCellReferencingEnabled));
            OnPropertyChanged(nameof(IsApwReferencingEnabled));
        }

        private ICommand _processApwReferenceSelectionCommand;
        public ICommand ProcessApwReferenceSelectionCommand {
            get {
                if (_processApwReferenceSelectionCommand == null) {
                    _processApwReferenceSelectionCommand = new RelayCommand(o => {
                        // A parameter of any other type becomes null, which
                        // ProcessApwReferenceSelection ignores.
                        ProcessApwReferenceSelection(o as ReferenceManagerWrapper.ReferenceUpdate);
                    });
                }

                return _processApwReferenceSelectionCommand;
            }
        }

        private ICommand _processApwReferenceCustomCommand;
        public ICommand ProcessApwReferenceCustomCommand {
            get {
                if (_processApwReferenceCustomCommand == null) {
                    _processApwReferenceCustomCommand = new RelayCommand(o => {
                        // Non-matching parameters become null and are ignored in the same way.
                        ProcessApwReferenceCustom(o as ReferenceManagerWrapper.ReferenceUpdateInformation);
                    });
                }

                return _processApwReferenceCustomCommand;
            }
        }

        private void NotifyChanged()
        {
            try
            {
                // Raised for collection changes and entry changes alike;
                // UpdateMaxIdentifiersWarning is one of the handlers.
                EventHandler handler = IdentifiersChanged;
                if (handler != null)
                {
                    handler.Invoke(this, EventArgs.Empty);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void IdentifierRemoved(object sender, EventArgs e)
        {
            try
            {
                IdentifierViewModel vm = sender as IdentifierViewModel;
                // If sender is not an IdentifierViewModel, vm is null, the next line throws, and
                // the exception is logged below.
                vm.Removed -= IdentifierRemoved;
                // RemoveIdentifier detaches both handlers again and disposes the entry.
                RemoveIdentifier(vm);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void IdentifierChanged(object sender, EventArgs e)
        {
            // Edits inside an entry are reported the same way as collection changes.
            NotifyChanged();
        }

        private void SaveAsPortfolio()
        {
            try
            {
                // Only valid entries with a non-empty ID are collected, sorted into plain members
                // and portfolios.
                List<string> members = new List<string>();
                List<string> portfolios = new List<string>();
                // The lists are built under the lock, and the dialog is launched after the lock is
                // released.
                lock (IdentifiersLock)
                {
                    foreach (IdentifierViewModel vm in Identifiers)
                    {
                        if (vm.IsValid && !string.IsNullOrEmpty(vm.ID))
                        {
                            if (vm.IsPortfolio)
                            {
                                portfolios.Add(vm.ID);
                            }
                            else
                            {
                                members.Add(vm.ID);
                            }
                        }
                    }
                }
                // When the dialog is unavailable, the command quietly does nothing.
                if (SaveAsPortfolioHtmlDialogAvailable)
                {
                    LaunchHtmlSaveAsPortfolioDialog(members, portfolios);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void LaunchHtmlSaveAsPortfolioDialog(List<string> identifiers, List<string> portfolios)
        {
            // The identifiers are passed to the dialog as a single JSON array string.
            string[] returnStrings = HtmlDialogHelper.LaunchHtmlDialog(SaveAsPortfolioUrl, new string[] { JsonConvert.SerializeObject(identifiers) });
            // A null or empty result is logged as a launch failure, and nothing is added.
            if (returnStrings == null || returnStrings.Length == 0)
            {
                TPLogger.Error("Error launching Portfolio Html Dialog", null);
                return;
            }
            // The Portfolio dialog only passes back one string
            string portfolioId = returnStrings[0];
            // A returned portfolio ID is entered through the UI path, so a subscriber can handle
            // it like a typed identifier.
            if(!string.IsNullOrEmpty(portfolioId))
            {
                AddIdentifierThroughUI(portfolioId);
                TPLogger.LogSidebarEvent("PortfolioCreated");
            }
            if (UseSingleIdentifierMode)
            {
                // In single-identifier mode, the quick portfolio is launched even when the
                // returned ID is empty.
                ServiceManager.LaunchQuickPortfolio(QuickPortfolioSyvarel, portfolioId);
            }
            
        }

        /// <summary>
        /// Show the limit warning below the identifiers if there are too many identifers
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UpdateMaxIdentifiersWarning(object sender, EventArgs e)
        {
            try
            {
                // Recomputed from the current count each time IdentifiersChanged fires.
                ShowWarning = HasTooManyIdentifiers;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void ProcessApwReferenceSelection(ReferenceManagerWrapper.ReferenceUpdate referenceUpdate) {
            if(referenceUpdate == null) {
                return;
            }

            // The selected reference name is entered as "=Name", so AddIdentifier applies its
            // usual duplicate and reference checks.
            AddIdentifier("=" + referenceUpdate.Reference.Name);
        }

        private void ProcessApwReferenceCustom(ReferenceManagerWrapper.ReferenceUpdateInformation referenceUpdateInformation) {
            if (referenceUpdateInformation == null) {
                return;
            }

            // Custom APW updates are not applied here; they are forwarded to ApwReferenceChanged
            // subscribers.
            OnApwReferenceChanged(this, new ApwReferenceChangedEventArgs(referenceUpdateInformation));
        }

        private void OnApwReferenceChanged(object sender, ApwReferenceChangedEventArgs referenceChangedEventArgs) {
            // With no subscribers, the event is simply dropped.
            if (ApwReferenceChanged != null) {
                ApwReferenceChanged(this, referenceChangedEventArgs);
            }
        }
    }
}
