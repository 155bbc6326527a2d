/*
 * Presents one chart tab to the view: it copies the tab's lock, hidden, label and chart state into
 * bindable properties and exposes commands that forward lock, unlock, rename, delete, hide and
 * reload requests to the tab service or chart service. The constructor seeds its fields from the
 * tab, then binds to the tab so later changes flow back in. It also rebinds its own IsLocked and
 * IsEmpty, and the tab collection's count, so command availability is re-evaluated. Locking and
 * renaming share one asynchronous path: fetch the chart document, ask for a save if it is new,
 * save it, then lock the tab on the UI thread.
 */
using System;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;

namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    public class ChartTabViewModel : ObservableBase
    {
        private const string MustSaveToLockDialogId = "ChartTabViewModel.MustSaveToLock";
        private const string MustLockToRenameDialogId = "ChartTabViewModel.MustLockToRename";
        private readonly ICoordinator _coordinator;
        private readonly IChartsServices _chartService;
        private readonly IDialogServices _dialogService;
        private readonly IChartTabService _tabService;
        private readonly IChartTab _tab;
        private readonly StrongRelayCommand _lockCommand;
        private readonly StrongRelayCommand _unlockCommand;
        private readonly StrongRelayCommand _deleteCommand;
        private readonly StrongRelayCommand _hideTabsCommand;
        private readonly StrongRelayCommand _renameCommand;
        private readonly StrongRelayCommand _reloadCommand;
        private string _label;
        private string _fullName;
        private bool _isLocked;
        private bool _isHidden;
        private bool _isEmpty;
        private bool _isRenaming;
        private bool _canReload;

        public IChartTab Tab
        {
            get { return _tab; }
        }

        public ICommand LockCommand
        {
            get { return _lockCommand; }
        }

        public ICommand RenameCommand
        {
            get { return _renameCommand; }
        }

        public ICommand UnlockCommand
        {
            get { return _unlockCommand; }
        }

        public ICommand DeleteCommand
        {
            get { return _deleteCommand; }
        }

        public ICommand HideTabsCommand
        {
            get { return _hideTabsCommand; }
        }

        public ICommand ReloadCommand
        {
            get { return _reloadCommand; }
        }

        public string Label
        {
            get { return _label; }
            set
            {
                // A value that differs from the tab's label (culture-sensitive comparison) is sent
                // to the tab service through Rename and is not stored here. Values pushed in by
                // the tab's own Label binding equal tab.Label, so they take the else branch and
                // update the field.
                if (!string.Equals(_tab.Label, value, StringComparison.CurrentCulture))
                {
                    Rename(value);
                }
                else
                {
                    _label = value;
                    OnPropertyChanged("Label");
                }
            }
        }

        public string FullName
        {
            // Falls back to the label when the full name is null, empty or whitespace, so a chart
            // with an empty display string still shows its tab label.
            get { return string.IsNullOrWhiteSpace(_fullName) ? _label : _fullName; }
            set
            {
                _fullName = value;
                OnPropertyChanged("FullName");
            }
        }

        public bool IsEmpty
        {
            get { return _isEmpty; }
            private set { SetProperty(ref _isEmpty, value); }
        }

        public bool IsLocked
        {
            get { return _isLocked; }
            private set { SetProperty(ref _isLocked, value); }
        }

        public bool IsHidden
        {
            get { return _isHidden; }
            private set { SetProperty(ref _isHidden, value); }
        }

        public bool IsRenaming
        {
            get { return _isRenaming; }
            private set { SetProperty(ref _isRenaming, value); }
        }

        public bool CanReload
        {
            get { return _canReload; }
            private set { SetProperty(ref _canReload, value); }
        }

        public ChartTabViewModel(ICoordinator coordinator, IChartsServices chartService, IDialogServices dialogService, IChartTabService tabService,
                                 IChartTab tab)
        {
            Contract.Requires(coordinator != null);
            Contract.Requires(chartService != null);
            Contract.Requires(dialogService != null);
            Contract.Requires(tabService != null);
            Contract.Requires(tab != null);

            _coordinator = coordinator;
            _chartService = chartService;
            _dialogService = dialogService;
            _tabService = tabService;
            _tab = tab;

            // The fields are seeded directly rather than through the property setters, so this
            // initial copy raises no change notifications.
            _label = tab.Label;
            _isLocked = tab.IsLocked;
            _isHidden = tab.IsHidden;
            _isEmpty = FilePathInfo.IsPathEmpty(tab.Chart);

            // These bindings push tab changes into this view model. A chart change also recomputes
            // IsEmpty, FullName and reload availability, because all three depend on the chart
            // path.
            tab.Bind(t => t.IsLocked, l => IsLocked = l, true);
            tab.Bind(t => t.IsHidden, h => IsHidden = h, true);
            tab.Bind(t => t.Label, l => Label = l, true);
            tab.Bind(t => t.Chart, c =>
            {
                IsEmpty = FilePathInfo.IsPathEmpty(c);
                FullName = c.GetDisplayString();
                UpdateCanReload();
            }, true);

            // Reload and hide get no can-execute predicate here. CanReload is exposed only as a
            // separate property.
            _lockCommand = new StrongRelayCommand(() => LockAsync(), CanLock);
            _renameCommand = new StrongRelayCommand(() => RenameAsync(), CanRename);
            _unlockCommand = new StrongRelayCommand(Unlock, CanUnlock);
            _deleteCommand = new StrongRelayCommand(Delete, CanDelete);
            _hideTabsCommand = new StrongRelayCommand(HideTabs);
            _reloadCommand = new StrongRelayCommand(() => ReloadChartInTab());

            // Each binding re-raises CanExecuteChanged for exactly the commands whose predicates
            // read that value: IsLocked feeds lock, unlock and delete, and IsEmpty feeds lock and
            // rename.
            this.Bind(x => x.IsLocked, _ =>
                                           {
                                               _lockCommand.RaiseCanExecuteChanged();
                                               _unlockCommand.RaiseCanExecuteChanged();
                                               _deleteCommand.RaiseCanExecuteChanged();
                                           }, true);

            this.Bind(x => x.IsEmpty, _ =>
                                          {
                                              _lockCommand.RaiseCanExecuteChanged();
                                              _renameCommand.RaiseCanExecuteChanged();
                                          }, true);

            // CanDelete counts the visible tabs, so any change in the number of tabs re-evaluates
            // delete.
            tabService.Tabs.Bind(x => x.Count, _ => _deleteCommand.RaiseCanExecuteChanged(), true);
        }

        private bool CanLock()
        {
            // Only a tab with a chart that is not already locked can be locked.
            return !IsEmpty && !IsLocked;
        }

        private bool CanRename()
        {
            return !IsEmpty;
        }

        public Task LockAsync()
        {
            // The predicate is checked again because this public method can be called directly,
            // not only through the command. The NoOp task keeps the method awaitable when nothing
            // happens.
            return CanLock() ? LockRenameHelper(false) : Tasks.NoOp;
        }

        public Task RenameAsync()
        {
            return CanRename() ? LockRenameHelper(true) : Tasks.NoOp;
        }

        private void UpdateCanReload()
        {
            // CanReload becomes true only for a document that is not in the New state. The
            // continuation runs only on successful completion, so a faulted or cancelled lookup
            // leaves CanReload at its previous value, which is false initially.
            var getDocInfo = _chartService.GetDocumentInfoAsync(ChartDocumentFilePath.SinglePath(_tab.Chart), false);
            _coordinator.ContinueOnUI(getDocInfo, info =>
                                                      {
                                                          CanReload = info.DocumentState != DocumentSaveState.New;
                                                      }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private Task LockRenameHelper(bool alsoRename)
        {
            var getDoc = _chartService.GetChartDocumentAsync(ChartDocumentFilePath.SinglePath(_tab.Chart), false);

            // This first UI continuation decides whether a save is needed. A null document yields
            // false. A New document shows a suppressible information dialog, using the rename
            // wording when alsoRename is set, and yields true. Any other state yields false. Then
            // chains either a save of the fetched document or an already completed NotRequired
            // result.
            var save = Tasks.Then(_coordinator.ContinueOnUI(getDoc, doc =>
                                                                       {
                                                                           if (doc == null)
                                                                               return false;

                                                                           if (doc.DocumentInfo.DocumentState == DocumentSaveState.New)
                                                                           {
                                                                               string message = ChartApplicationResources.MustSaveToLockMessage;
                                                                               string dialogId = MustSaveToLockDialogId;

                                                                               if (alsoRename)
                                                                               {
                                                                                   message = ChartApplicationResources.MustLockToRenameMessage;
                                                                                   dialogId = MustLockToRenameDialogId;
                                                                               }

                                                                               _dialogService.LaunchSuppressibleInformationDialog(message, dialogId);
                                                                               return true;
                                                                           }

                                                                           return false;
                                                                       }, TaskContinuationOptions.OnlyOnRanToCompletion),
                                 result => result ? _chartService.SaveDocumentAsync(getDoc.Result) : Tasks.FromResult(SaveOperationResult.NotRequired));

            // The lock happens only if a document was found and the save was not cancelled. For
            // example, a New document whose save the user cancels stays unlocked, while an already
            // saved document gets NotRequired and is locked. getDoc has completed by this point,
            // because the chain starts only after it ran to completion.
            return _coordinator.ContinueOnUI(save, result =>
                                                       {
                                                           var doc = getDoc.Result;

                                                           if (doc != null && result != SaveOperationResult.Canceled)
                                                           {
                                                               _tabService.Lock(_tab);

                                                               if (alsoRename)
                                                               {
                                                                   // Setting false and then true leaves IsRenaming true
                                                                   // and produces a fresh false-to-true transition each
                                                                   // time, even if rename mode was already on.
                                                                   IsRenaming = false;
                                                                   IsRenaming = true;
                                                               }
                                                           }
                                                       }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private Task ReloadChartInTab()
        {
            // Reload reopens the chart at the tab's current path with no extra open options.
            return _chartService.OpenDocumentAsync(ChartDocumentFilePath.SinglePath(_tab.Chart), OpenDocumentOptions.None, false);
        }

        private bool CanUnlock()
        {
            return IsLocked;
        }

        public void Unlock()
        {
            // Only a locked tab is unlocked. IsLocked is not changed here; it follows the tab
            // through the constructor binding.
            if (CanUnlock())
                _tabService.Unlock(_tab);
        }

        internal bool CanDelete()
        {
            // Deleting needs an unlocked tab and at least two visible tabs. For example, with
            // three tabs of which two are hidden, the visible count is 1 and delete stays
            // disabled.
            return !IsLocked && _tabService.Tabs.Count(x => !x.IsHidden) > 1;
        }

        public void Delete()
        {
            if (CanDelete())
                _tabService.Delete(_tab);
        }

        public void Rename(string label)
        {
            // A null label violates the contract. The Label field changes only when the tab's
            // Label binding reports the new value back.
            Contract.Requires(label != null);

            _tabService.Rename(_tab, label);
        }

        public void HideTabs()
        {
            // Delegates to the tab service without passing this tab.
            _tabService.HideTabs();
        }
    }
}
