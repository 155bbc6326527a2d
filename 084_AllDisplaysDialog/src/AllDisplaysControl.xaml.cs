using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;
using System.Windows.Data;
using System.Diagnostics;
using System.Linq;

namespace AllDisplaysDialog
{
    /// <summary>
    /// Interaction logic for AllDisplaysControl.xaml
    /// </summary>
    public partial class AllDisplaysControl : UserControl
    {
        #region Event Declarations

        // used for broadcasting selected components
        public delegate void ComponentSelectedHandler(ComponentNode component);
        public event ComponentSelectedHandler ComponentSelected;

        // used to notify observers app searching has completed
        public delegate void SearchCompleteHandler();
        public event SearchCompleteHandler             SearchComplete;

        #endregion

        #region Dependency Properties

        /// <summary>
        /// Registered with a default of true; nothing in this control reads it.
        /// </summary>
        public static readonly DependencyProperty ShowNewlyAddedProperty =
            DependencyProperty.Register("ShowNewlyAdded", typeof(bool), typeof(AllDisplaysControl), new PropertyMetadata(true));
        public bool ShowNewlyAdded
        {
            get { return (bool)GetValue(ShowNewlyAddedProperty); }
            set { SetValue(ShowNewlyAddedProperty, value); }
        }

        /// <summary>
        /// Page id appended to the help link opened by the help button; defaults to an empty
        /// string.
        /// </summary>
        public static readonly DependencyProperty OAPageProperty =
            DependencyProperty.Register("OAPage", typeof(string), typeof(AllDisplaysControl), new PropertyMetadata(""));
        public string OAPage
        {
            get { return (string)GetValue(OAPageProperty); }
            set { SetValue(OAPageProperty, value); }
        }


        public static readonly DependencyProperty ApplicationNameProperty =
            DependencyProperty.Register("ApplicationName", typeof(string), typeof(AllDisplaysControl), new PropertyMetadata(""));
        public string ApplicationName
        {
            get { return (string)GetValue(ApplicationNameProperty); }
            set { SetValue(ApplicationNameProperty, value); }
        }

        #endregion

        // encapsulates all displays and flat list of display categories (top level nodes of tree)
        public ComponentTree componentTree = new ComponentTree();
        public List<ComponentNode> categories = new List<ComponentNode>();

        // flat list of all components shown in the display grid
        public ComponentList componentView;

        // depth of the current display root
        public static int BaseDepth;

        public ComponentNode DisplayRoot { get; set; }
        private int _lastSelectedCategoryIndex = -1;

        // used to keep track of whether the last viewed category was expanded so we can restore it after a user navigates to a new category.
        private bool _lastDisplayRootWasExpanded = false;

        public DataGrid DisplayGrid
        {
            get { return displayGrid; }
        }

        public AllDisplaysControl()
        {
            Logger.Info("Constructing all displays control");
            InitializeComponent();

            // When categories are selected the DisplayGrid will only show components who are in the path of the DispayRoot
            // this is done via a CollectionViewSorce style filter that is defined in the xaml. See $CollectionViewSource_Filter
            componentView = Resources["all_components"] as ComponentList;
            componentView.SetControl(this);
            UpdateCategoryListBox();
            // Puts the search box into its inactive placeholder state on start-up.
            OnSearchLoseFocus(null, null);
        }

        /// <summary>
        /// Rebuilds the tree and category list from host state; the static ComponentUtil.State is
        /// set first so the tree built next can use it.
        /// </summary>
        public void Load(ApplicationState state)
        {
            Logger.Info();

            ComponentUtil.State = state;
            // Replaces the tree, but the flat list only ever gets nodes added, so a second Load
            // would keep the old nodes as well.
            componentTree = new ComponentTree(true, state.Tabs);
            categories    = ComponentUtil.GenerateCategoryList(componentTree.Root);

            UpdateCategoryListBox();
            CreateDisplayGrid(componentTree.Root);
            OnSearchLoseFocus(null, null);

            // Runs after the list box is filled; SelectCategory matches by text prefix against the
            // items just created.
            SelectCategory(state.ActiveTab);

            helpButton.ToolTip = "Open the " + ApplicationName + " help page";
        }

        #region Search Box Methods

        bool _isSearchBoxActive;
        bool IsSearchBoxActive {
            get { return _isSearchBoxActive; }
            set 
            {
                bool wasActive = _isSearchBoxActive;

                _isSearchBoxActive = value;

                // Clears the placeholder text only on the inactive-to-active transition, so
                // refocusing keeps what the user typed.
                if (value && !wasActive)
                {
                    searchTextBox.Text = ""; 
                }

                if (value)
                {
                    this.searchTextBox.FontStyle   = System.Windows.FontStyles.Normal;
                    this.searchTextBox.Foreground  = System.Windows.Media.Brushes.Black;
                }
                else
                {                    
                    // Setting the placeholder text raises TextChanged; IsSearching is already
                    // false here, so it does not start a search.
                    searchTextBox.Text             = "Search";
                    this.searchTextBox.FontStyle   = System.Windows.FontStyles.Italic;
                    this.searchTextBox.Foreground  = System.Windows.Media.Brushes.Gray;
                }
            }
        }

        /// <summary>
        /// True only when the box is active and holds user text, so the "Search" placeholder never
        /// counts as a query.
        /// </summary>
        public bool IsSearching {
            get { return IsSearchBoxActive && searchTextBox.Text != ""; }
        }

        #endregion

        #region Category List

        // creates items for each displayed category
        void UpdateCategoryListBox()
        {
            Logger.Info();

            // Clearing the selection first makes removing the items raise no selection change for
            // a stale item.
            categoryListBox.SelectedItem = null;
            categoryListBox.Items.Clear();

            // this views the display selected categories because we have no item style defined
            foreach (ComponentNode node in categories)
            {
                var catItem = new ListBoxItem();
                categoryListBox.Items.Add(catItem);

                if (!IsSearching)
                {
                    catItem.Content = node.DisplayText;
                }
                else
                {
                    // While searching, categories with no hits are shown disabled and those with
                    // hits get a count suffix such as "Quotes (3)".
                    if (node.Hits > 0)
                    {
                        catItem.Content = node.DisplayText + " (" + node.Hits + ")";
                    }
                    else
                    {
                        catItem.Content  = node.DisplayText;
                        catItem.IsEnabled = false;
                    }
                    
                }
                
            }

            // Restores the previous selection by index, which stays valid because items are
            // rebuilt in the same order from the same category list.
            if (_lastSelectedCategoryIndex >= 0)
            {
                if (_lastSelectedCategoryIndex < categoryListBox.Items.Count)
                {
                    categoryListBox.SelectedIndex = _lastSelectedCategoryIndex;
                }
                else
                {
                    Logger.Error("last selected category is out of range"); // should not be possible
                }
            }
            else
            {
                // With no earlier selection the first item, which stands for all categories, is
                // selected.
                if (categoryListBox.Items.Count > 0)
                {
                    categoryListBox.SelectedIndex = 0;
                }
            }
        }

        #endregion

        #region Display Grid

        // get the currently selected component node from the display grid
        public ComponentNode GetSelectedItem()
        {
            return displayGrid.SelectedItem as ComponentNode;
        }

        // flattens entire tree and puts into collection so it can be displayed in the display grid
        void CreateDisplayGrid(ComponentNode node)
        {
            Logger.Info("Creating and Populating Display Grid");
            PopulateDisplayGrid(node);
        }

        // flatten all nodes below node parameter into the component view
        // using a recursive traversal
        void PopulateDisplayGrid(ComponentNode node)
        {
            componentView.Add(node);

            if (node.Children == null)
                return;

            foreach (ComponentNode child in node.Children)
            {
                PopulateDisplayGrid(child);
            }
        }

        // Updates the displayed components to be the children of the selected node
        // done by just setting the DisplayRoot property and letting binding invoke the collection view filter
        void OnCategorySelectionChanged(object sender, SelectionChangedEventArgs args)
        {
            Logger.Info();
            
            // Clearing and rebuilding the list box raises this with no selection; that case is
            // ignored.
            if (categoryListBox.SelectedIndex < 0)
                return;
            
            ComponentMenu newRoot;
            // we hack in an All Categories node for the tree since the to do it properly would
            // require additional complexity in the tree (which probably will be handled eventually)
            if (categoryListBox.SelectedIndex == 0)
            {
                newRoot = componentTree.Root; 
            }
            else
            {
                newRoot = GetCompNodeFromIndex(categoryListBox.SelectedIndex) as ComponentMenu;

                if (newRoot == null)
                    return;
            }

            // unselect the previous root and restore it's expansion state
            if (_lastSelectedCategoryIndex > 0)
            {
                ComponentMenu previousRoot = GetCompNodeFromIndex(_lastSelectedCategoryIndex) as ComponentMenu;

                if (previousRoot != null)
                    previousRoot.CategoryExpanded = _lastDisplayRootWasExpanded;
            }

            // Remembers the new root's state before forcing it open, so it can be put back when
            // the user moves away.
            _lastDisplayRootWasExpanded = newRoot.CategoryExpanded;
            newRoot.CategoryExpanded    = true;
            DisplayRoot                 = newRoot;
            // Stored statically so depth-based rendering can be measured relative to the selected
            // root.
            BaseDepth                   = DisplayRoot.Depth;
            
            displayGrid.ScrollToTop();

            _lastSelectedCategoryIndex = categoryListBox.SelectedIndex;
        }

        private ComponentNode GetCompNodeFromIndex(int index)
        {   
            var listItem = categoryListBox.Items[index] as ListBoxItem;
            if (listItem == null)
            {
                Logger.Error("error getting selected item");
                return null;
            }

            // The lookup uses the item text, so a search-mode item such as "Quotes (3)" will not
            // be found by name.
            var item    = listItem.Content as string;
            if (item == null)
            {
                Logger.Error("item content could not be converted to a string");
                return null;  
            }
            var newRoot = componentTree.Root.FindSubMenu(item);
            if (newRoot == null)
            {
                Logger.Error("selected category not found in component tree");
                return null;
            }

            return newRoot;
        }

        // Selects a category if it exists
        public void SelectCategory(string category)
        {
            if (string.IsNullOrEmpty(category))
            {
                Logger.Info("attempt to select null or empty category");
                return;
            }

            foreach (ListBoxItem item in categoryListBox.Items)
            {
                var itemText = (string)item.Content;
                // Prefix match so a stored name also matches its search-mode label with a hit
                // count; the first match wins.
                if (itemText.StartsWith(category))
                {
                    
                    categoryListBox.SelectedItem = item;
                    Logger.Info("category selected: " + itemText);
                    return;
                }
            }

            Logger.Info("selected category not found: " + category);
        }

        #endregion

        #region Event Handlers


        void OnClear(object sender, RoutedEventArgs e)
        {
            Logger.Info();
            searchTextBox.Text = "";
            searchTextBox.Focus();
        }

        void OnSearchGainFocus(object sender, RoutedEventArgs e)
        {
            IsSearchBoxActive = true;
        }

        void OnSearchLoseFocus(object sender, RoutedEventArgs e)
        {
            // Only an empty box goes back to the placeholder; typed text stays active.
            if (searchTextBox.Text == "")
                IsSearchBoxActive = false;
        }

        void OnSearchBoxTextChanged(object sender, RoutedEventArgs e)
        {
            // Searching runs asynchronously; the category list and grid are refreshed in
            // OnSearchComplete.
            if (IsSearching)
            {
                componentTree.SearchAsync(searchTextBox.Text, OnSearchComplete);
            }
            else
            {
                // updates category list filtered by search results
                if (searchTextBox.Text == "")
                {
                    UpdateCategoryListBox();

                    // resets the IsSearchHit flag for all nodes
                    // so that they no longer appear highlighted.
                    componentTree.ResetSearchHits();

                    // updates the component list so that highlighted rows are no longer displayed
                    // this is also done in the component search complete handler
                    componentView.NotifyListChanged(null, null);
                }
            }
        }


        // applies when searching is active and gets invoked after search is complete
        void OnSearchComplete()
        {
            // Rebuilds the categories first so hit counts are shown before the grid refilters.
            UpdateCategoryListBox();

            // expands a category if it has children with search hits. This allows
            // the user to find the category to see that we found something of interest for them.
            componentTree.ExpandCategoriesWithSearchHits();

            // notify observers
            SearchComplete();
        }

        void OnSearchKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Down)
            {
                this.displayGrid.SelectNextRow();
            }
            else if (e.Key == Key.Up)
            {
                this.displayGrid.SelectPreviousRow();
            }
            else if (e.Key == Key.Return && !e.IsRepeat)
            {
                OnComponentSelected();
            }
            
        }

        // convenience for user interaction from KeyDown event for grid
        void OnGridKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return && !e.IsRepeat)
            {
                OnComponentSelected();
                e.Handled = true;
            }
            // if there is a category selected and use hits the left arrow key we send input focus to the category
            // list box, this gives them a little bit of keyboard only navigation support.
            else if (e.Key == Key.Left)
            {
                // Focusing the selected item keeps arrow navigation in the list where the user
                // left it.
                if (categoryListBox.SelectedItem is ListBoxItem)
                    (categoryListBox.SelectedItem as ListBoxItem).Focus();
                else
                    categoryListBox.Focus();

                e.Handled = true;
            }
        }

        void OnCategoryKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Right)
            {
                // Ensures a row exists to focus when the user moves right into the grid.
                displayGrid.SelectFirstIfNoneSelected();
                displayGrid.FocusOnSelectedRow();
                e.Handled = true;
            }
        }


        // just handles notifying observers that a component has been selected. 

        // if the row is a category we just expand or collapse it to make it 
        // easier for users to browse the tree without dealing with the
        // explicit columns that allow you to collapse/expand rows
        void OnGridDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var dataGridRow = sender as DataGridRow;

            if (dataGridRow == null) return;

            ComponentNode node  = dataGridRow.Item as ComponentNode;
           
            // Double-clicking a category toggles its expansion instead of adding it; the filter
            // hides or shows its children.
            if (node != null && node.IsCategory)
            {
                ComponentMenu menu = node as ComponentMenu;
                if (menu != null)
                {
                    menu.CategoryExpanded = !menu.CategoryExpanded;
                    return;
                }
            }

            if (node != null)
                ComponentSelected(node);
        }

        // handles everything required for a valid selection, notifying observers, adding the display if required,
        // and then closing the dialog.
        void OnComponentSelected()
        {
            var node = GetSelectedItem();
            if (node == null)
            {
                Logger.Warning("attempt to add invalid selection");
                return;
            }

            ComponentSelected(node);
        }

        void OnHelp(object sender, RoutedEventArgs e)
        {
            // launch the help page here
            try
            {
                // Lets the process launched next bring its window to the foreground.
                WinApi.AllowSetForegroundWindow(-1); // allow anyone to access the process we're about to create.
                //Parameter -1 allows access by any process

                string launchExe = @"syvarel://oa?action=OA_PAGE_OPEN&PAGE_ID=" + OAPage;
                // The using disposes the Process handle at once; the launched page is not waited
                // on.
                using (Process.Start(launchExe))
                    ;
            }
            catch (Exception exception)
            {
                Logger.LogException(exception, "error while launching help page");
            }
            
        }

        // re-center the preference dialog whenever it's size changes
        void OnPreferenceDialogSizeChanged(object sender, SizeChangedEventArgs e)
        {
            var window = sender as Window;
            if (window == null) return;

            WindowUtil.CenterWindow(this, window);
        }

        void OnClose(object sender, EventArgs e)
        {
            componentView.Dispose();
        }

        #endregion

        #region Filters and Utils
        private void OnExpandAll(object sender, RoutedEventArgs e)
        {
            if (DisplayRoot == null)
                return;

            ExpandOrCollapseAllChildren(DisplayRoot, true);
        }

        private void OnCollapseAll(object sender, RoutedEventArgs e)
        {
            if (DisplayRoot == null)
                return;
            
            ExpandOrCollapseAllChildren(DisplayRoot, false);
        }

        private void ExpandOrCollapseAllChildren(ComponentNode root, bool expand)
        {
            // Recurses only into categories; Children must not be null here, since OfType would
            // throw on it.
            foreach (ComponentMenu child in root.Children.OfType<ComponentMenu>())
            {
                child.CategoryExpanded = expand;

                ExpandOrCollapseAllChildren(child, expand);
            }
        }

        //  This is how we filter the displayed components based on the selected category
        void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            ComponentNode node = e.Item as ComponentNode;
            if (node != null)
            {
                // check to see if this item's parent is the display root
                // or if any of the item's parents are collapsed
                // if so, return false
                ComponentMenu currentParent = node.Parent;

                e.Accepted = false;

                while (currentParent != null)
                {
                    if (currentParent == DisplayRoot)
                    {
                        e.Accepted = true;
                        break;
                    }

                    // The display root itself is checked before its expanded flag, so a collapsed
                    // root still shows its direct children.
                    if (!currentParent.CategoryExpanded)
                    {
                        e.Accepted = false;
                        break;
                    }

                    currentParent = currentParent.Parent;
                }

                // add search filter
                if (IsSearching)
                {
                    e.Accepted = node.Hits > 0 && e.Accepted;
                }
            }
        }

        #endregion

    }

}
