/*
 * Base for tree nodes with observable expanded, visible, selected, label and drop-highlight state,
 * plus a child collection that can start with a shared placeholder. A node created with lazy
 * loading holds only LoadingChild until LoadChildrenAsync replaces it. Expanding the node triggers
 * that load only while a placeholder is its single child. Expanding or selecting a node expands
 * its parent, and that step repeats up to the root. Label updates arriving from the model under
 * "Label" must be strings.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>
    /// Base for a generic object in a TreeView.
    /// </summary>
    public class TreeViewItemViewModel : BaseViewModel
    {
        #region Constructors

        protected TreeViewItemViewModel(IServiceProvider services, TreeViewItemViewModel parent, bool lazyLoadChildren)
            : base(services)
        {
            _parent = parent;

            _isExpanded = CreateProperty(IsExpandedPropertyName, false);
            _isVisible = CreateProperty(IsVisiblePropertyName, true);
            _isSelected = CreateProperty(IsSelectedPropertyName, false);
            // Shows "Loading..." until a label arrives from the model or is set by a subclass.
            _label = CreateProperty(LabelPropertyName, "Loading...");
            _possibleDrop = CreateProperty<bool>(PossibleDropPropertyName,false);

            Children = new ObservableCollection<TreeViewItemViewModel>();
            _modelPropertyChangedActions.Add(LabelPropertyName, obj => {
                // A non-string payload, including null, throws ArgumentException rather than being
                // ignored.
                if (!(obj is string val)) throw new ArgumentException(LabelPropertyName);
                Label = val;
            });

            if (lazyLoadChildren)
                Children.Add(LoadingChild);
        }


        /// <summary>
        /// Used only for the static placeholders: it has no services or parent and does not
        /// register the Label handler.
        /// </summary>
        private TreeViewItemViewModel()
        {
            _isExpanded = CreateProperty<bool>(IsExpandedPropertyName);
            _isVisible = CreateProperty<bool>(IsVisiblePropertyName, true);
            _isSelected = CreateProperty<bool>(IsSelectedPropertyName);
            _label = CreateProperty<string>(LabelPropertyName);
            _possibleDrop = CreateProperty<bool>(PossibleDropPropertyName, false);
            _children = new ObservableCollection<TreeViewItemViewModel>();
        }


        #endregion

        /// <summary>
        /// Single shared instances used by every tree; HasDummyChild recognises them by reference,
        /// so a new object with the same label would not count as a placeholder.
        /// </summary>
        public static readonly TreeViewItemViewModel LoadingChild = new TreeViewItemViewModel { Label = "Loading..." };
        public static readonly TreeViewItemViewModel LoadErrorChild = new TreeViewItemViewModel { Label = "Load Error" };

        #region Properties

        private ObservableCollection<TreeViewItemViewModel> _children;
        public ObservableCollection<TreeViewItemViewModel> Children
        {
            get => _children;
            protected set
            {
                // Assigning null keeps the existing collection but still raises the change
                // notification.
                if (value != null)
                {
                    _children = value;
                }
                    
                OnPropertyChanged("Children");
            }
        }

        private TreeViewItemViewModel _parent;
        public TreeViewItemViewModel Parent
        {
            get => _parent;
            set => _parent = value;
        }

        public const string IsExpandedPropertyName = "IsExpanded";
        private ObservableProperty<bool> _isExpanded;
        public bool IsExpanded
        {
            get => _isExpanded.Value;
            set
            {
                // Order matters: the node's own value is set, then ancestors are expanded
                // recursively, then children are loaded. Collapsing with false does not affect the
                // parent.
                _isExpanded.Value = value;

                if (value && _parent != null)
                    _parent.IsExpanded = true;

                if (value)
                    LoadChildrenIfNeccessary();
            }
        }

        public const string IsSelectedPropertyName = "IsSelected";
        protected ObservableProperty<bool> _isSelected;
        public virtual bool IsSelected
        {
            get => _isSelected.Value;
            set
            {
                _isSelected.Value = value;
                if (value && _parent != null)
                    _parent.IsExpanded = true;
            }
        }

        /// <summary>
        /// A node becomes visible if any child is visible, and the result is pushed up through
        /// every ancestor. A node with no children becomes invisible, while an unloaded node stays
        /// visible because LoadingChild is visible.
        /// </summary>
        public void SetVisibility()
        {
            IsVisible = Children.Any(c => c.IsVisible);
            if (Parent != null) Parent.SetVisibility();
        }


        /// <summary>
        /// Returns the first child whose model matches, or null when none does.
        /// </summary>
        protected TreeViewItemViewModel GetItemViewModelFromModel(object item)
        {
            foreach (TreeViewItemViewModel childvm in Children)
            {
                if (childvm.ModelIsSameAs(item))
                    return childvm;
            }
            return null;
        }

        public const string IsVisiblePropertyName = "IsVisible";
        private ObservableProperty<bool> _isVisible;
        public bool IsVisible
        {
            get => _isVisible.Value;
            set => _isVisible.Value = value;
        }

        public const string LabelPropertyName = "Label";
        protected ObservableProperty<string> _label;
        public virtual string Label
        {
            get => _label.Value;
            set => _label.Value = value;
        }

        public const string PossibleDropPropertyName = "PossibleDrop";
        private ObservableProperty<bool> _possibleDrop;
        public bool PossibleDrop
        {
            get => _possibleDrop.Value;
            set => _possibleDrop.Value = value;
        }

        public virtual bool IsWritable => false;

        public virtual bool IsDraggable => false;

        /// <summary>
        /// True only when there is exactly one child and it is one of the two placeholders, so a
        /// load error also lets a later expand retry the load.
        /// </summary>
        public bool HasDummyChild => Children.Count == 1 && (Children[0] == LoadingChild || Children[0] == LoadErrorChild);

        #endregion

        #region Loading

        /// <summary>
        /// The default returns null and loads nothing; LoadChildrenIfNeccessary ignores the
        /// returned task.
        /// </summary>
        public virtual Task LoadChildrenAsync()
        {
            return null;
        }

        #endregion

        #region Selecting

        /// <summary>
        /// Recursively unselect everything in this subtree
        /// </summary>
        public void UnSelectAll()
        {
            // Children are cleared before the node itself. Setting false here never expands
            // parents, so clearing a subtree does not reopen anything above it.
            foreach (TreeViewItemViewModel child in Children)
                child.UnSelectAll();
            if (IsExpanded)
                IsExpanded = false;
            if (IsSelected)
                IsSelected = false;
        }

        #endregion

        #region Drag N Drop

        /// <summary>
        /// By default no item may be dropped onto this node.
        /// </summary>
        public virtual bool AllowDropType(TreeViewItemViewModel item)
        {
            return false;
        }

        #endregion

        #region Helper Methods

        protected void LoadChildrenIfNeccessary()
        {
            if (HasDummyChild)
                LoadChildrenAsync();
        }

        #endregion

        #region Disposing

        private bool _isDisposed;
        /// <summary>
        /// Only records disposal; there is nothing else to release at this level.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (_isDisposed)
                return;


            _isDisposed = true;
        }

        #endregion
    }
}
