/*
 * Base for folders and entries in the favorites tree, tracking title, edit mode, child nodes and a
 * link back to the parent folder. Every property change is followed by SaveFavoriteTree. That call
 * climbs Parent links to the root FavoritesViewModel and saves there, unless that view model is
 * still being built. The base also offers cut, copy and paste through FavoriteClipboard, opening
 * documents in the topmost window or a new one, and a lazily loaded icon.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Xml.Serialization;
using DMUtilities;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.ViewModels;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using System.Windows.Media.Imaging;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.ViewModels.Favorites
{
    public abstract class FavoriteTreeNode : ViewModelBase
    {
        private BitmapImage _icon;

        private bool _isInEditMode;
        /// <summary>
        /// Keeps XmlSerializer from following the link back to the parent.
        /// </summary>
        [XmlIgnore]
        public FavoriteDirectory Parent { get; set; }
        public bool IsInEditMode
        {
            get { return _isInEditMode; }
            set
            {
                _isInEditMode = value;
                // Also raises Title, so bindings on it re-read it when edit mode changes.
                OnPropertyChanged("Title");
                OnPropertyChanged("IsInEditMode");
            }
        }

        private ObservableCollection<FavoriteTreeNode> _nodes;
        public ObservableCollection<FavoriteTreeNode> Nodes
        {
            get { return _nodes; }
            set
            {
                _nodes = value;
                OnPropertyChanged("Nodes");
            }
        }

        private string _title;
        public string Title
        {
            get { return _title; }
            set
            {
                _title = value;
                OnPropertyChanged("Title");
            }
        }

        public abstract void Edit();

        public abstract void Delete();

        public abstract void OpenInNewTab();
        public abstract void OpenInNewWindow();

        public ICommand EditModeFinishedCommand
        {
            get
            {
                // A new command is built on each get.
                return new RelayCommand(EditModeFinishedImpl);
            }
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            // Saves after notifying, so every property change on any node, including Nodes and
            // IsExpanded, calls SaveFavoriteTree.
            base.OnPropertyChanged(propertyName);
            SaveFavoriteTree();
        }

        #region IO

        public void Cut()
        {
            FavoriteClipboard.CutFavoriteNode(this);
        }

        public void Copy()
        {
            FavoriteClipboard.CopyFavoriteNode(this);
        }

        public void Paste()
        {
            FavoriteClipboard.PasteFavoriteNode(this);
        }

        #endregion IO

        public void SaveFavoriteTree()
        {
            if (!FavoritesViewModel.IsConstructing)
                GetTopLevelViewModel(this).SaveFavorites();
        }

        protected FavoriteTreeNode(FavoriteDirectory parent)
        {
            Parent = parent;
        }

        public BitmapImage Icon
        {
            get
            {
                // A null from LoadIcon isn't cached, so the next get tries again.
                if (_icon == null)
                {
                    _icon = LoadIcon();
                }
                return _icon;
            }

        }

        protected abstract BitmapImage LoadIcon();

        /// <summary>
        /// Recurses up Parent links, and returns null when the topmost node isn't a
        /// FavoritesViewModel.
        /// </summary>
        public static FavoritesViewModel GetTopLevelViewModel(FavoriteTreeNode node)
        {
            if (node.Parent == null)
                return node as FavoritesViewModel;
            return GetTopLevelViewModel(node.Parent);
        }

        #region Implementation specific to FavoriteTreeNode

        protected void OpenUrlsInNewTab(IEnumerable<IDocumentDefinition> documentDefinitions)
        {
            SdmWindowViewModel viewModel = AppEnvironment.Instance.GetTopSdmWindowViewModel();
            foreach (IDocumentDefinition definition in documentDefinitions)
            {
                viewModel.NavigateToDocumentDefinition(definition, false, false);
            }
        }

        protected void OpenUrlsInNewWindow(IEnumerable<IDocumentDefinition> documentDefinitions)
        {
            // The whole sequence goes to one new window rather than one window per document.
            AppEnvironment.Instance.CreateNewSdmMainWindow(documentDefinitions);
        }

        /// <summary>
        /// Leaves edit mode first. An empty or whitespace-only title, e.g. "  ", keeps the old
        /// title.
        /// </summary>
        private void EditModeFinishedImpl(object o)
        {
            var title = o as string;
            IsInEditMode = false;
            if (string.IsNullOrWhiteSpace(title))
                return;
            Title = title;
        }

        #endregion Implementation specific to FavoriteTreeNode
    }
}
