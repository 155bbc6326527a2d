/*
 * Abstract tree node for a directory in the online file system. Its content loads lazily through
 * LoadDirectoryContent on the model. When "Children" data arrives, the child list is rebuilt,
 * reusing matched view models and asking the subclass's CreateViewModelFromModel for new ones.
 * Selecting a path can be deferred: the target is kept in _itemNeedsSelected until this node's
 * path is known or its children have loaded. Then the selection is pushed down to the children.
 */
using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using BelreVo.Platform.Application.ICS.Core;

using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;


namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    using PanesDotChartsPane = Panes.ChartsPane;

    internal abstract class OnlineFileSystemDirectoryViewModel : OnlineFileSystemItemViewModel
    {

        protected OnlineDirectoryInfo _directory
        {
            get { return _modelItem as OnlineDirectoryInfo; }
        }


        private bool _hideEmptyFolders;

        #region Constructors

        public OnlineFileSystemDirectoryViewModel(IServiceProvider services, OnlineDirectoryInfo dir, OnlineFileSystemDirectoryViewModel parent, bool hideEmptyFolders)
            : base(services, dir, parent, true)
        {
            _hideEmptyFolders = hideEmptyFolders;

            // Null data or data that is not a sequence of file system items replaces the children
            // with the single shared LoadErrorChild node, so the tree shows a failure instead of
            // stale entries.
            _modelPropertyChangedActions.Add("Children", (obj) =>
            {
                if (obj == null || !(obj is IEnumerable<OnlineFileSystemItemInfo>))
                {
                    this.Children = new ObservableCollection<PanesDotChartsPane.TreeViewItemViewModel>() { PanesDotChartsPane.TreeViewItemViewModel.LoadErrorChild };
                    return;
                }
                IEnumerable<OnlineFileSystemItemInfo> data = obj as IEnumerable<OnlineFileSystemItemInfo>;
                RegenerateChildrenList(data);
            });

        }
        #endregion

        /// <summary>
        /// Returning null from this method leaves that model item out of the tree.
        /// </summary>
        protected abstract OnlineFileSystemItemViewModel CreateViewModelFromModel(OnlineFileSystemItemInfo item);


        #region Methods
        public override Task LoadChildrenAsync()
        {
            return Coordinator.ScheduleOnModel(() =>
            {
                _directory.LoadDirectoryContent(false);
            });
        }

        /// <summary>
        /// Matches candidates by model reference through ModelIsSameAs in a linear scan; a match
        /// that is not an OnlineFileSystemItemViewModel comes back as null.
        /// </summary>
        private OnlineFileSystemItemViewModel GetItemViewModelFromModel(OnlineFileSystemItemInfo item)
        {
            foreach (PanesDotChartsPane.TreeViewItemViewModel candidate in this.Children)
            {
                if (candidate.ModelIsSameAs(item))
                    return candidate as OnlineFileSystemItemViewModel;
            }
            return null;
        }

        private void RegenerateChildrenList(IEnumerable<OnlineFileSystemItemInfo> items)
        {
            var newChildrenList = new ObservableCollection<PanesDotChartsPane.TreeViewItemViewModel>();
            foreach (OnlineFileSystemItemInfo item in items)
            {
                OnlineFileSystemItemViewModel vm = GetItemViewModelFromModel(item);
                if (vm==null)
                    vm = CreateViewModelFromModel(item);
                if (vm != null)
                    newChildrenList.Add(vm);
            }
            this.Children = newChildrenList;
            // Visibility is set only after the new list is in place, because SetVisibility works
            // on the current Children.
            if (_hideEmptyFolders)
                SetVisibility();

            // A selection requested before the children were loaded is retried now that they
            // exist.
            if (!FilePathInfo.IsPathEmpty(_itemNeedsSelected))
            {
                SetSelectedItem(_itemNeedsSelected);
            }
        }


        /// <summary>
        /// If this directory's own path is still empty, the target is stored and applied later by
        /// the path handler.
        /// </summary>
        public override void SetSelectedItem(FilePathInfo item)
        {
            if (FilePathInfo.IsPathEmpty(ItemPath))
            {
                _itemNeedsSelected = item;
                return;
            }

            // When the target lies under this directory, the call either starts loading or
            // forwards the target to every child and expands this directory. Otherwise the
            // directory collapses.
            bool subPath = FilePathInfo.IsSubPath(ItemPath, item);

            if (subPath)
            {
                //This should be the folder of the chartlist, we need to load it's data
                // because at this point, we don't know which child item will be correct.
                if (this.HasDummyChild)
                {
                    // The load task is not awaited. The pending target is kept, and
                    // RegenerateChildrenList calls back here once the data arrives. The early
                    // return skips clearing it.
                    LoadChildrenAsync();
                    //We just set the current directory (but not the leaf). We can now get called
                    //again when the data is loaded to actually set things.
                    _itemNeedsSelected = item;
                    return;
                }

                foreach (PanesDotChartsPane.TreeViewItemViewModel vm in Children)
                {
                    OnlineFileSystemItemViewModel node = vm as OnlineFileSystemItemViewModel;

                    if (node!=null)
                        node.SetSelectedItem(item);

                }
                IsExpanded = true;
            }
            else
            {
                IsExpanded = false;
            }
            // Reached only after the target has been applied, so a pending selection is used once.
            _itemNeedsSelected = FilePathInfo.Empty;
        }

        #endregion

    }


}
