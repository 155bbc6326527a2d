/*
 * Presents the series hierarchy as a tree of checkboxes and turns the user's choices back into a
 * SeriesSubset. The constructor fetches the SeriesHierarchy service and recursively copies every
 * root submenu into CheckableSeriesSubmenu and CheckableSeriesItem nodes. Items whose id is in the
 * given set start checked, as do submenus whose identifier is in the expanded set.
 * CheckSeriesCommand pushes one check value down to every item under a submenu. GetSelectedSubset
 * walks the copied tree to collect the ids of checked items and the identifiers of checked
 * submenus, together with the lookup flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.SeriesBrowser;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using GalaSoft.MvvmLight.Command;
using Math = System.Math;

namespace BelreVo.Platform.Application.ICS.Application.ChartTypeOptions
{
    public class SeriesSelectorViewModel : ViewModelBase
    {
        /// <summary>
        /// Lookup flag, started from the constructor argument and copied into each SeriesSubset
        /// that GetSelectedSubset returns.
        /// </summary>
        private readonly ObservableProperty<bool> _seriesLookup;

        public bool SeriesLookup {
            get { return _seriesLookup.Value; }
            set { _seriesLookup.Value = value; }
        }

        /// <summary>
        /// Roots of the checkable copy, set once in the constructor. Only nodes built by
        /// PopulateSubmenu live here, which is what lets GetSelectedSubset cast them to the
        /// checkable types.
        /// </summary>
        private ObservableCollectionProperty<SeriesSubmenu> _rootMenuOptions;

        public IEnumerable<SeriesSubmenu> RootMenuOptions
        {
            get { return _rootMenuOptions.Value; }
        }

        /// <summary>
        /// Depth-first walk using an explicit stack instead of recursion. Results come out in pop
        /// order, so the lists do not follow the menu's display order. Nodes that are neither a
        /// checkable submenu nor a checkable item are skipped.
        /// </summary>
        public SeriesSubset GetSelectedSubset()
        {
            IList<String> selectedIds = new List<String>();
            IList<string> expandedMenus = new List<string>();

            Stack<SeriesMenuNode> remainingNodes = new Stack<SeriesMenuNode>(RootMenuOptions);
            while (remainingNodes.Any())
            {
                SeriesMenuNode node = remainingNodes.Pop();

                CheckableSeriesSubmenu submenuNode = node as CheckableSeriesSubmenu;
                CheckableSeriesItem itemNode = node as CheckableSeriesItem;
                // A submenu's IsChecked records its expanded state, kept separate from item
                // selection, so it feeds expandedMenus rather than selectedIds.
                if(submenuNode != null)
                {
                    foreach (SeriesMenuNode child in submenuNode.MenuItems)
                    {
                        if (submenuNode.IsChecked)
                        {
                            expandedMenus.Add(submenuNode.GetUniqueIdentifer());
                        }
                        remainingNodes.Push(child);

                    }
                }
                else if (itemNode != null)
                {
                    // Only checked items are collected. A tree with no checked items gives an
                    // empty id list, which PopulateSubmenu would treat as every item checked if
                    // passed back in.
                    if (itemNode.IsChecked)
                    {
                        selectedIds.Add(itemNode.SeriesId);
                    }
                }
                
            }
            return new SeriesSubset(selectedIds, expandedMenus, SeriesLookup);
        }

        /// <summary>
        /// Needs a SeriesHierarchy registered in services. The lookup value and both sets are only
        /// read here, not kept.
        /// </summary>
        public SeriesSelectorViewModel(IServiceProvider services, ISet<String> validSeriesIds, ISet<String> expandedMenus, bool supportsSeriesLookup) : base(services)
        {
            _seriesLookup = CreateProperty<bool>("SeriesLookup", supportsSeriesLookup);
            //Set root.
            SeriesHierarchy hierarchy = services.GetService<SeriesBrowser.SeriesHierarchy>();
            IList<SeriesSubmenu> rootOptions = new List<SeriesSubmenu>();

            // Each root is copied rather than reused, so check state lives only in this view model
            // and the shared hierarchy's nodes are left as they were.
            foreach (SeriesSubmenu submenu in hierarchy.RootMenuOptions.Value)
            {
                rootOptions.Add(PopulateSubmenu(submenu, null, validSeriesIds, expandedMenus));
            }

            _rootMenuOptions = CreateCollection<SeriesSubmenu>("RootMenuOptions", rootOptions);

            // Created after the tree exists. The handler acts on whatever submenu the parameter
            // supplies.
            _checkSeriesCommand = new RelayCommand<CheckSubmenuCommandParameter>(CheckSeriesCommandHandler);
        }

        /// <summary>
        /// Copies one submenu and its descendants. Children are taken from a queue in their
        /// original order, nested submenus recurse, and plain items become checkable items.
        /// Example: with vaildIds {"A"}, item A starts checked and item B unchecked; with an empty
        /// vaildIds both start checked. Nodes of any other type are dropped from the copy.
        /// </summary>
        private SeriesSubmenu PopulateSubmenu(SeriesSubmenu originalSubmenu,  SeriesSubmenu parent, ISet<String> vaildIds, ISet<String> expandedMenus)
        {
            CheckableSeriesSubmenu newSubmenu = new CheckableSeriesSubmenu(originalSubmenu, expandedMenus.Contains(originalSubmenu.GetUniqueIdentifer()));
            Queue<SeriesMenuNode> menuQueue = new Queue<SeriesMenuNode>(originalSubmenu.MenuItems);
            
            while(menuQueue.Any())
            {
                SeriesMenuNode node = menuQueue.Dequeue();

                SeriesSubmenu submenu = node as SeriesSubmenu;
                SeriesItem item = node as SeriesItem;
                if (submenu != null)
                {
                    newSubmenu.AddMenuItem(PopulateSubmenu(submenu, newSubmenu, vaildIds, expandedMenus));
                }
                else if (item != null)
                {
                    newSubmenu.AddMenuItem(new CheckableSeriesItem(item, vaildIds.Contains(item.SeriesId) ||  !vaildIds.Any()));
                }
                
            }
            return newSubmenu;
        }

        private RelayCommand<CheckSubmenuCommandParameter> _checkSeriesCommand;
        public ICommand CheckSeriesCommand => _checkSeriesCommand;

        /// <summary>
        /// Sets IsChecked on every checkable item beneath args.Submenu at any depth. Submenus are
        /// only traversed, so their own IsChecked, which GetSelectedSubset reports as expanded, is
        /// left unchanged.
        /// </summary>
        public void CheckSeriesCommandHandler(CheckSubmenuCommandParameter args)
        {
            Stack<SeriesMenuNode> stackedNodes = new Stack<SeriesMenuNode>();
            stackedNodes.Push(args.Submenu);
            while (stackedNodes.Any())
            {
                SeriesMenuNode node = stackedNodes.Pop();

                CheckableSeriesItem item = node as CheckableSeriesItem;
                SeriesSubmenu submenu = node as SeriesSubmenu;
                if (item != null)
                {
                    item.IsChecked = args.IsChecked;
                }
                else if (submenu != null)
                {
                    foreach (SeriesMenuNode menu in submenu.MenuItems)
                    {
                        stackedNodes.Push(menu);
                    }
                }
            }
        }
        

        /// <summary>
        /// Copy of a SeriesItem with its own observable IsChecked. Parent, SeriesGroup, Path and
        /// Name come from the original item.
        /// </summary>
        public class CheckableSeriesItem : SeriesItem
        {
            private readonly ObservableProperty<bool> _isChecked;

            public bool IsChecked
            {
                get { return _isChecked.Value; }
                set { _isChecked.Value = value; }
            }

            public CheckableSeriesItem(SeriesItem item, bool isChecked) : base(item.Parent, item.SeriesGroup)
            {
                Path = item.Path;
                Name = item.Name;
                _isChecked = CreateProperty<bool>("IsChecked", isChecked);
            }
        }
        
        /// <summary>
        /// Copies only the submenu header. Its children are added one by one by PopulateSubmenu
        /// through AddMenuItem.
        /// </summary>
        public class CheckableSeriesSubmenu : SeriesSubmenu
        {
            private readonly ObservableProperty<bool> _isChecked;


            public bool IsChecked
            {
                get { return _isChecked.Value; }
                set { _isChecked.Value = value; }
            }
            
            public CheckableSeriesSubmenu(SeriesSubmenu menu, bool isChecked) : base(menu.Parent, menu.Name)
            {
                Path = menu.Path;
                Name = menu.Name;
                _isChecked = CreateProperty<bool>("IsChecked", isChecked);

            }
        }
    }

    /// <summary>
    /// Command payload: Submenu is the root of the subtree to update, and IsChecked is the value
    /// written to each item in it.
    /// </summary>
    public class CheckSubmenuCommandParameter
    {
        
        public SeriesSubmenu Submenu { get; set; }

        public bool IsChecked { get; set; }
    }
}
