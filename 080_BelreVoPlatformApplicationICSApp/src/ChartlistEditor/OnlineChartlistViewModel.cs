using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    /// <summary>
    /// Represents an online chartlist in the file system.
    /// </summary>
    internal class OnlineChartlistViewModel : OnlineFileSystemItemViewModel, ChartlistInternalHierarchy
    {
        #region Data members

        private ChartlistDocument _chartlist;

        private bool _isLoading;
        private System.Threading.Tasks.Task _isLoadingTask;
        // Commands
        private readonly RelayCommand _deleteListCommand;
        private readonly RelayCommand _addGroupCommand;
        private readonly RelayCommand _renameCommand;
        private readonly RelayCommand _batchOptionCommand;

        #endregion // Data members

        #region Constructor, destructor

        /// <summary>
        /// Initializes a new instance of the <see cref="OnlineChartlistViewModel"/> class.
        /// </summary>
        /// <param name="services">The service provider to use.</param>
        /// <param name="chartlist">The online chartlist.</param>
        /// <param name="parent">The owning filesystem view model.</param>
        public OnlineChartlistViewModel(IServiceProvider services, OnlineFileInfo chartlist, OnlineChartlistDirectoryViewModel parent)
            : base(services, chartlist, parent, true)
        {
            // Create commands
            _deleteListCommand = new RelayCommand(() => ServiceProviderExtensions.GetService<IChartlistsServices>(this.Services).DeleteDocumentAsync(ItemPath));
            _addGroupCommand = new RelayCommand(() => AddGroup());
            _renameCommand = new RelayCommand(() => ServiceProviderExtensions.GetService<IChartlistsServices>(this.Services).RenameDocumentAsync(ItemPath));
            _batchOptionCommand = new RelayCommand(() => BatchingOptionsCommandHandler());


            // Set up the model property changed actions
            ModelPropertyChangedActions.Add("Children", o =>
            {
                // check that the data type matches
                if (o is IEnumerable<ChartlistInternalItem>)
                {
                    RegenerateChildrenList(o as IEnumerable<ChartlistInternalItem>);
                }
            });
        }

        #endregion // Constructor, destructor

        #region Properties

        /// <summary>
        /// Returns the ChartlistItemsWithChildren model for this item. Intended to be used by other ChartlistViewModel types to quickly get the reference.
        /// </summary>
        public ChartlistItemsWithChildren ModelItemWithChildren { get { return _chartlist; } }

        /// <summary>
        /// Whether this item is writable.
        /// </summary>
        public override bool IsWritable
        {
            // Writability follows the file path, not the loaded document, so it is known before
            // the list is opened.
            get { return FilePathInfo.IsFilePathWritable(ItemPath); }
        }

        #endregion //Properties

        #region Methods

        /// <summary>
        /// asynchronously loads children into the editor
        /// </summary>
        public override System.Threading.Tasks.Task LoadChildrenAsync()
        {
            // A second caller while a load is running gets the same task, so the document is
            // opened only once and the model handler is attached only once.
            if (_isLoading)
            {
                return _isLoadingTask;
            }

            // Loading code
            _isLoading = true;
            System.Threading.Tasks.Task<ChartlistDocument> openTask = null;
            // The document is fetched only on the first load; later calls reuse the opened
            // document and just request a fresh copy of its children.
            if (_chartlist == null)
            {
                // queue up the request to the chartlist service
                openTask = ServiceProviderExtensions.GetService<IChartlistsServices>(this.Services).OpenDocumentAsync(ItemPath, false);
            }
            Action loadChildren = () =>
            {
                // A null document means the open gave no result; the tree then shows a single
                // error child instead of items.
                if (_chartlist == null)
                {
                    Children = new ObservableCollection<TreeViewItemViewModel>
                    {
                        TreeViewItemViewModel.LoadErrorChild
                    };
                    _isLoading = false;
                    _isLoadingTask = null;
                }
                else
                {
                    // Children arrive through the "Children" action set up in the constructor,
                    // which rebuilds the list on the model thread.
                    _chartlist.PropertyChangedWithData += ModelPropertyChanged;
                    _chartlist.RequestForCopyOfData("Children");
                    _isLoading = false;
                    _isLoadingTask = null;
                }
            };
            if (openTask != null)
            {
                // This continuation runs however the open ends; on a fault or cancellation no
                // document is kept, so the error child is shown and loading is cleared.
                _isLoadingTask = Coordinator.ContinueOnModel(openTask,
                 () =>
                 {
                     _chartlist = openTask.Status == System.Threading.Tasks.TaskStatus.RanToCompletion ? openTask.Result : null;
                     loadChildren();
                 },
                System.Threading.Tasks.TaskContinuationOptions.None);
            }
            else
            {
                _isLoadingTask = Coordinator.ScheduleOnModel(loadChildren);
            }
            return _isLoadingTask;
        }

        /// <summary>
        /// Regenerate items views based on chartlist items. 
        /// Call on model thread.
        /// </summary>
        /// <param name="items">New list of internal items.</param>
        protected void RegenerateChildrenList(IEnumerable<ChartlistInternalItem> items)
        { 
            var children = new ObservableCollection<TreeViewItemViewModel>();
            foreach (var item in items)
            {
                // Existing view models are reused where possible so that expansion and selection
                // state survive a rebuild.
                var vM = GetItemViewModelFromModel(item);
                if (vM == null && item is ChartlistInternalChart)
                {
                    vM = new ChartlistInternalChartViewModel(Services, item as ChartlistInternalChart, this);
                }
                else if (vM == null && item is ChartlistInternalGroup)
                {
                    vM = new ChartlistInternalGroupViewModel(Services, item as ChartlistInternalGroup, this);
                }
                // Items that are neither charts nor groups, and have no existing view model, are
                // left out of the tree.
                if (vM != null)
                {
                    children.Add(vM);
                }
            }

            // The collection is replaced as a whole rather than edited in place, so bindings see
            // one change per rebuild.
            Children = children;
        }

        /// <summary>
        /// Adds the specified chart to this Chartlist.
        /// Assumes call on UI thread.
        /// </summary>
        /// <param name="items">The charts to add.</param>
        public void AddCharts(IEnumerable<OnlineChartViewModel> items)
        {
            // The paths are copied into a list now, on the UI thread, so the deferred model-thread
            // work does not enumerate the view models later.
            IEnumerable<FilePathInfo> paths = new List<FilePathInfo>(items.Select(item => item.ItemPath));
            bool needsSave = false;
            System.Threading.Tasks.Task task;
            if (_chartlist == null)
            {
                // The document may not be open yet; the charts are added only after loading
                // finishes, and nothing is added if loading gave no document.
                task = Coordinator.ContinueOnModel(LoadChildrenAsync(), () =>
                {
                    if (_chartlist == null)
                    {
                        return;
                    }
                    needsSave = _chartlist.AddCharts(paths);
                },
                System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
            }
            else
            {
                task = Coordinator.ScheduleOnModel(() => { needsSave = _chartlist.AddCharts(paths); });
            }
            // Saving happens only when the model reports a change, e.g. when every chart was
            // already present nothing is saved.
            Coordinator.ContinueOnUI(task, () =>
            {
                if (needsSave) { SaveChartlist(); }
                IsExpanded = true;
            },
            System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Adds a new empty group to the chartlist.
        /// Assumes call on UI thread.
        /// </summary>
        public void AddGroup()
        {
            Exception error = null;
            System.Threading.Tasks.Task task;
            if (_chartlist == null)
            {
                // Same load-then-act order as AddCharts; the new group starts with an empty name.
                task = Coordinator.ContinueOnModel(LoadChildrenAsync(),
                    () =>
                    {
                        if (_chartlist == null)
                        {
                            return;
                        }
                        _chartlist.AddNewGroup(String.Empty, ref error);
                    },
                System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
            }
            else
            {
                task = Coordinator.ScheduleOnModel(() => { _chartlist.AddNewGroup(String.Empty, ref error); });
            }
            Coordinator.ContinueOnUI(task, () =>
            {
                IsExpanded = true; // Expand to show new element
            },
            System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Deletes specified item from the chartlist.
        /// Assumes call on UI thread.
        /// </summary>
        /// <param name="item">The item to remove.</param>
        public void DeleteElement(ChartlistInternalItem item)
        {
            // The document must already be loaded here; unlike AddGroup this does not load it
            // first.
            var task = Coordinator.ScheduleOnModel(() => { _chartlist.DeleteElement(item); });
            Coordinator.ContinueOnUI(task, () => { SaveChartlist(); },
                System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Rename a chartlist group asynchronously, and returns whether the operation was successful in a task.
        /// </summary>
        /// <param name="group">The group that should be renamed.</param>
        /// <param name="newName">The new name of the group.</param>
        /// <returns>a task indicating whether the chartlist rename succeeded</returns>
        public System.Threading.Tasks.Task<bool> RenameChildGroup(ChartlistInternalGroup group, string newName)
        {
            Exception error = null;
            var task = Coordinator.ScheduleOnModel(() =>
            {
                // The document must already be loaded; the rename reports failure through error
                // instead of throwing.
                _chartlist.RenameChildGroup(group, newName, ref error);
            });
            return Coordinator.ContinueOnUI(task, () =>
            {
                // On failure the user sees the error dialog and the task yields false; on success
                // the list is saved and it yields true.
                if (error != null)
                {
                    ServiceProviderExtensions.GetService<IDialogServices>(this.Services).LaunchDocumentErrorHandlingDialog(ItemPath, error);
                    return false;
                }
                SaveChartlist();
                return true;
            },
             System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Returns this object because this is a root element.
        /// </summary>
        /// <returns>Returns this object because this is a root element.</returns>
        public OnlineChartlistViewModel GetRootChartlist()
        {
            return this;
        }

        /// <summary>
        /// Saves the current chartlist.
        /// </summary>
        public void SaveChartlist()
        {
            // The save is started and not awaited; its outcome is left to the chartlist service.
            ServiceProviderExtensions.GetService<IChartlistsServices>(this.Services).SaveDocumentAsync(_chartlist);
        }

        /// <summary>
        /// Reorders from in relation to a target ViewModel. Possibly moving it to a new group.
        /// </summary>
        /// <param name="from">the item being moved</param>
        /// <param name="toItem">must be ChartlistInternalItemViewModel or OnlineChartlistViewModel.
        /// </param>
        public void ReorderInternalItem(ChartlistInternalItemViewModel from,
            TreeViewItemViewModel toItem)
        {
            Exception error = null;


            System.Threading.Tasks.Task task;
            if (toItem is ChartlistInternalItemViewModel)
            {
                ChartlistInternalItemViewModel to = toItem as ChartlistInternalItemViewModel;
                // Both ends must belong to this chartlist; a drag from another list is ignored
                // here rather than moved across lists.
                if (from.GetRootChartlist() != this || to.GetRootChartlist() != this) { return; }

                // Groups may only sit at the top level, so a group dropped onto an item inside
                // another group is refused.
                if (!(to.Parent is OnlineChartlistViewModel) && from is ChartlistInternalGroupViewModel)
                {
                    return;
                }

                ChartlistItemsWithChildren fromParent = from.ItemParent.ModelItemWithChildren;
                ChartlistItemsWithChildren toParent = to.ItemParent.ModelItemWithChildren;
                task = Coordinator.ScheduleOnModel(() =>
                {
                    // Dropping a chart onto a group it is not already in appends it to that group
                    // (index -1) instead of placing it beside the group.
                    if (to.Item is ChartlistInternalGroup && from.Item is ChartlistInternalChart && fromParent != to.Item)
                    {
                        (to.Item as ChartlistInternalGroup).AddElement(from.Item, -1, ref error);
                        // The element is removed from its old parent only after the add succeeded,
                        // so a failed add leaves the item where it was rather than losing it.
                        if (error == null)
                        {
                            fromParent.DeleteElement(from.Item);
                        }
                    }
                    else
                    {
                        // The index is taken before any change, so the moved item lands at the
                        // target's current position.
                        int insertIndex = toParent.ChildIndex(to.Item);
                        if (toParent != fromParent)
                        {
                            toParent.AddElement(from.Item, insertIndex, ref error);
                            if (error != null) { return; }
                            fromParent.DeleteElement(from.Item);
                        }
                        else
                        {
                            toParent.ReorderElement(from.Item, insertIndex);
                        }
                    }
                });
            }
            else if (toItem is OnlineChartlistViewModel)
            {
                OnlineChartlistViewModel chartlist = toItem as OnlineChartlistViewModel;
                // Moving onto the chartlist root is only meaningful for an item inside a group;
                // top-level items, or a target that is not itself a root, leave the tree
                // unchanged.
                if (from.Parent == chartlist || chartlist.GetRootChartlist() != chartlist || !(from.Parent is ChartlistInternalGroupViewModel))
                {
                    return;
                }
                ChartlistInternalGroupViewModel fromParent = from.Parent as ChartlistInternalGroupViewModel;
                ChartlistItemsWithChildren chartlistModel = chartlist.ModelItemWithChildren;
                task = Coordinator.ScheduleOnModel(() =>
                {
                    chartlistModel.AddElement(from.Item, -1, ref error);
                    if (error != null)
                    {
                        return;
                    }
                    fromParent.DeleteElement(from.Item);
                });

            }
            else
            {
                // cannot move into this item, because it is not a group or chartlist
                return;
            }
            // The list is saved only when the model change succeeded; on error the dialog is shown
            // and nothing is written.
            Coordinator.ContinueOnUI(task, () =>
            {
                if (error != null)
                {
                    ServiceProviderExtensions.GetService<IDialogServices>(this.Services).LaunchDocumentErrorHandlingDialog(ItemPath, error);
                }
                else
                {
                    SaveChartlist();
                }
            },
             System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private void BatchingOptionsCommandHandler()
        {
            // Invoke command to batching options window
            Action task = () =>
            {
                // Loading can end without a document, in which case there are no options to edit.
                if (_chartlist == null)
                {
                    return;
                }
                // open and load batch options for the chartlist
                ServiceProviderExtensions.GetServiceOrThrow<IChartlistsServices>(this.Services).EditDocumentBatchOptionsAsync(_chartlist);
            };
            // Load children if there are no children
            if (HasDummyChild)
            {
                var dummyTask = LoadChildrenAsync();
                Coordinator.ContinueOnUI(dummyTask, task, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
            }
            else
            {
                task();
            }
        }

        /// <summary>
        /// Online charts may always be dropped here; an inner chart only when it comes from a group
        /// of this same list, since a top-level chart dropped on its own list would not move.
        /// </summary>
        public override bool AllowDropType(TreeViewItemViewModel item)
        {
            if (item is OnlineChartViewModel)
            {
                return true;
            }
            if (item is ChartlistInternalChartViewModel)
            {
                ChartlistInternalChartViewModel chart = item as ChartlistInternalChartViewModel;
                if (chart.GetRootChartlist() == this && chart.Parent != this)
                {
                    return true;
                }
            }
            return false;
        }

        #endregion //Methods

        #region Commands

        /// <summary>
        /// Gets a command that deletes this item.
        /// </summary>
        public ICommand DeleteListCommand { get { return _deleteListCommand; } }

        /// <summary>
        /// Gets a command that adds a group.
        /// </summary>
        public ICommand AddGroupCommand { get { return _addGroupCommand; } }

        /// <summary>
        /// Gets a command that renames this chartlist.
        /// </summary>
        public ICommand RenameCommand { get { return _renameCommand; } }

        /// <summary>
        /// Gets a command that opens the batching options window.
        /// </summary>
        public ICommand BatchOptionCommand { get { return _batchOptionCommand; } }

        #endregion // Commands
    }
}
