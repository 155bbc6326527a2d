/*
 * Abstract base for online file system tree nodes. It mirrors the model item's path in an
 * observable property and derives the label from it: the folder name for directories and the name
 * otherwise. Each path change also raises IsWritable. The constructor subscribes to the model's
 * data changes, then asks for a copy of the path. When the path arrives, any selection requested
 * too early is applied.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;

using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;


namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    using PanesDotChartsPane = Panes.ChartsPane;

    internal abstract class OnlineFileSystemItemViewModel : PanesDotChartsPane.TreeViewItemViewModel
    {

        protected readonly OnlineFileSystemItemInfo _modelItem;
        private readonly ObservableProperty<FilePathInfo> _itemPath;
        private bool _isDisposed;

        #region Public Properties

        public FilePathInfo ItemPath
        {
            get { return _itemPath.Value; }
            // Setting the path also rewrites Label, so a label set separately is replaced on the
            // next path update.
            set
            {
                _itemPath.Value = value;
                if (this is OnlineFileSystemDirectoryViewModel)
                {
                    Label = ItemPath.FolderName;
                }
                else
                {
                    Label = ItemPath.Name;
                }
                OnPropertyChanged("IsWritable");
            }
        }

        /// <summary>
        /// Holds a selection target received before this node's path was known; FilePathInfo.Empty
        /// means nothing is pending.
        /// </summary>
        protected FilePathInfo _itemNeedsSelected = FilePathInfo.Empty;


        #endregion

        #region Constructors

        public OnlineFileSystemItemViewModel(IServiceProvider services, OnlineFileSystemItemInfo item, OnlineFileSystemItemViewModel parent, bool lazyLoad)
            : base(services, (PanesDotChartsPane.TreeViewItemViewModel)parent, lazyLoad)
        {
            if (item == null)
            {
                throw new ArgumentNullException("item");
            }
            _modelItem = item;

            _itemPath = CreateProperty(OnlineFileSystemItemInfo.PathProperty, FilePathInfo.Empty);


            // Values that are not a FilePathInfo leave the path unchanged, but the pending
            // selection is still retried.
            ModelPropertyChangedActions.Add(OnlineFileSystemItemInfo.PathProperty, new Action<object>((obj) =>
            {
                if (obj is FilePathInfo)
                { 
                    ItemPath = (FilePathInfo)obj;
                }
                if (!FilePathInfo.IsPathEmpty(_itemNeedsSelected))
                {
                    SetSelectedItem(_itemNeedsSelected);
                }

            }));

            // Subscribing happens before the request so that the path copy is delivered to
            // ModelPropertyChanged.
            Coordinator.ScheduleOnModel(() =>
            {
                _modelItem.PropertyChangedWithData += ModelPropertyChanged;
                _modelItem.RequestForCopyOfData(OnlineFileSystemItemInfo.PathProperty);
            });
        }
        #endregion

        public virtual void SetSelectedItem(FilePathInfo item)
        {
            if (FilePathInfo.IsPathEmpty(ItemPath))
            {
                _itemNeedsSelected = item;
                return;
            }

            // Selected and expanded both follow the match, so a node that no longer matches the
            // target is deselected and collapsed as well.
            bool selected = GuiPath.IsPathEquivalent(ItemPath, item);
            IsSelected = selected;
            IsExpanded = selected;

            _itemNeedsSelected = FilePathInfo.Empty;
        }


        public override bool ModelIsSameAs(object model)
        {
            return model == _modelItem;
        }
        /// <summary>
        /// Removes the model subscription made in the constructor, queued on the model side like
        /// the subscription was.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (_isDisposed)
                return;
            if (disposing)
            {
                base.Dispose(disposing);

                Coordinator.ScheduleOnModel(() =>
                {
                    _modelItem.PropertyChangedWithData -= ModelPropertyChanged;
                });

                _isDisposed = true;
            }
        }
    }
}
