/*
 * Defines payload classes for add, identifier, validation and multi-id events, and a check-state
 * model for a list of identifiers shown in WPF controls. Item holds a symbol and a display name
 * but hands its checked state to the ItemOrganizer it was built with. The organizer keeps the list
 * of checked items, the most recently checked item and an optional widget that it tells about
 * selection changes. ItemCategory groups items in an observable collection and derives a selected
 * index from their checked states. An organizer must exist before its items are built, and setting
 * Item.IsChecked is the path that keeps item and organizer in step.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace SyneTia
{
    /// <summary>
    /// Carries no data; the type alone marks the event.
    /// </summary>
    public class _DLorraNexEvents_AddOperationStartedEvent { }
    public class _DLorraNexEvents_AddOperationFinishedEvent {

        public bool success;
        public string message;
        public _DLorraNexEvents_AddOperationFinishedEvent(bool success, string message) {
            this.success = success;
            this.message = message;
        }
    }
    public class _DLorraNexEvents_IdentifierChangedEvent {

        public List<string> identifiers;
        public _DLorraNexEvents_IdentifierChangedEvent(List<string> identifiers) {
            this.identifiers = identifiers;
        }
    }
    public class _DLorraNexEvents_ValidateIdentEvent {

        public string identToValidate;
        /// <summary>
        /// Typed as object, so the payload places no constraint on the value stored.
        /// </summary>
        public object isValid;
        public _DLorraNexEvents_ValidateIdentEvent(string identToValidate, object isValid) {
            this.identToValidate = identToValidate;
            this.isValid = isValid;
        }
    }
    public class _DLorraNexEvents_UseMultipleIdsChangedEvent {

        public bool @checked;
        public _DLorraNexEvents_UseMultipleIdsChangedEvent(bool @checked) {
            this.@checked = @checked;
        }
    }
    /// <summary>
    /// Equality uses Name and Symbol, so two separate instances with the same pair count as equal
    /// in lists such as the organizer's checked list; the hash uses Name alone, which stays
    /// consistent with that equality.
    /// </summary>
    public class Item : System.IEquatable<Item>, System.ComponentModel.INotifyPropertyChanged
    {
        public ItemOrganizer Organizer;
        String _symbol;
        /// <summary>
        /// Shared by every Item of every organizer and guarded by _locker, so each new Item gets a
        /// distinct order number even when items are created on several threads.
        /// </summary>
        private static int m_counter = 0;
        /// <summary>
        /// Fixed at construction, so it reflects creation order, not position in a category or any
        /// later sorting. Example: the first three items created in the process, A, B and C, get 0,
        /// 1 and 2, and keep those numbers after a descending sort.
        /// </summary>
        int m_uniqueOrder;
        private static readonly object _locker = new object();

        public Item(ItemOrganizer organizer)
        {
            Organizer = organizer;
            lock (_locker)
            {
                m_uniqueOrder = m_counter++;
            }
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the handler to a local first means a subscriber removed between the null
            // check and the call cannot cause a null invocation.
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        public String Symbol
        {
            get
            {
                return _symbol;
            }
            set
            {
                _symbol = value;
                // Recomputed on each assignment, so only the two special symbols are marked not
                // deletable; any other value, null included, makes the item deletable.
                IsDeletable = Symbol != "ALL_COMPANIES" && Symbol != "ALL_SELECTED_PORTFOLIOS";
            }
        }

        public string CategoryName { get; set; }
        public string Name { get; set; }

        public bool IsChecked
        {
            // The organizer decides: the item counts as checked only if the organizer's list holds
            // this very instance and no-select mode is off.
            get { return Organizer.IsItemChecked(this); }
            set
            {
                // Checking goes through the organizer, which in single-check mode unchecks every
                // other item first; the notification here is for this item only, and the other
                // items raise their own as the organizer unchecks them.
                if (value) Organizer.CheckItem(this);
                else Organizer.UncheckItem(this);
                OnPropertyChanged("IsChecked");
            }
        }
        public bool IsDeletable { get; private set; }

        public override bool Equals(Object other)
        {
            if (other == null)
                return false;

            // The exact type must match, so an instance of a derived type never equals a plain
            // Item.
            if (this.GetType() != other.GetType())
                return false;

            var _other = other as Item;
            if (Object.ReferenceEquals(this, other))
                return true;
            else
            {
                return Equals(_other);
            }
        }

        public bool Equals(Item other)
        {
            if (other == null)
                return false;

            if (Object.ReferenceEquals(this, other))
                return true;

            return Name == other.Name
                && Symbol == other.Symbol;
        }

        /// <summary>
        /// Name must be set before the item is hashed, since GetHashCode is called on it directly.
        /// </summary>
        public override int GetHashCode()
        {
            return Name.GetHashCode();
        }

        public override string ToString()
        {
            return Symbol;
        }

        public int GetUniqueOrder()
        {
            return m_uniqueOrder;
        }
    }
    /// <summary>
    /// Groups items under a category name; it holds no check state of its own and reads it from the
    /// items, which in turn ask their organizer.
    /// </summary>
    public class ItemCategory : System.ComponentModel.INotifyPropertyChanged
    {
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Reading returns the index of the first checked item, or -1 when none is checked; when
        /// several items may be checked, the later ones are not reflected.
        /// </summary>
        public int SelectedIndex
        {
            get
            {
                for (int i = 0; i < Items.Count; i++)
                {
                    if (Items[i].IsChecked)
                    {
                        return i;
                    }
                }
                return -1;
            }
            set
            {
                // -1 unchecks only the first checked item found. Example: with items 1 and 3
                // checked in multi-check mode, setting -1 unchecks item 1, and a read afterwards
                // returns 3.
                if (value == -1)
                {
                    if (SelectedIndex != -1)
                        Items[SelectedIndex].IsChecked = false;
                    return;
                }


                // Any other value outside 0 to Count-1 is ignored. A valid index checks that item,
                // which in single-check mode clears the previous one, so a read afterwards returns
                // the new index.
                if (value >= 0 && value < Items.Count)
                {
                    Items[value].IsChecked = true;
                }
            }
        }

        public string CategoryName { get; set; }
        public System.Collections.ObjectModel.ObservableCollection<Item> Items { get; set; }
    }
    /// <summary>
    /// Owns the categories, the checked list and the current item. _CheckedItems.Contains and
    /// Remove go through Item.Equals, so an instance with the same Name and Symbol as a checked one
    /// matches there, while IsItemChecked compares references.
    /// </summary>
    public class ItemOrganizer: System.ComponentModel.INotifyPropertyChanged
    {
        System.Collections.ObjectModel.ObservableCollection<ItemCategory> _Items;
        List<Item> _CheckedItems = new List<Item>();
        System.Collections.ObjectModel.ObservableCollection<System.Windows.Controls.MenuItem> _BenchMarkMenuItems = new System.Collections.ObjectModel.ObservableCollection<System.Windows.Controls.MenuItem>();
        System.Collections.ObjectModel.ObservableCollection<System.Windows.Controls.Control> _ToolsMenuItems = new System.Collections.ObjectModel.ObservableCollection<System.Windows.Controls.Control>();
        /// <summary>
        /// CheckItem and UncheckAllItems notify it only when it is set.
        /// </summary>
        public IDWidgetWPFControl Widget;
        bool _allowMultipleChecks;
        /// <summary>
        /// While true, IsItemChecked reports false for every item even though the checked list is
        /// kept, so the checked state shows again once the flag is cleared.
        /// </summary>
        bool _noselect;
        /// <summary>
        /// The item most recently passed to CheckItem; cleared when that item is unchecked, even if
        /// other items stay checked in multi-check mode.
        /// </summary>
        Item _currentItem;
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }


        public ItemOrganizer(bool allowMultipleChecks)
        {
            _Items = new System.Collections.ObjectModel.ObservableCollection<ItemCategory>();
            _allowMultipleChecks = allowMultipleChecks;
            _noselect = false;
            _currentItem = null;
            Widget = null;
        }

        public void SetNoSelect(bool noselect)
        {
            _noselect = noselect;
        }

        /// <summary>
        /// Includes the special all-companies and all-portfolios symbols but skips anything in a
        /// category named header, in display order.
        /// </summary>
        public void GetAllIdents(out List<string> listIdents)
        {
            listIdents = new List<string>();
            if (_Items.Count > 0)
            {
                foreach (var category in _Items)
                {
                    foreach (var item in category.Items)
                    {
                        // Filter-out header
                        if (category.CategoryName != "header")
                        {
                            listIdents.Add(item.Symbol);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Unlike GetAllIdents, this goes through GetAllItems, so special symbols are dropped too,
        /// and the result follows item creation order rather than display order. Example: items
        /// created as X then Y but shown as Y, X yield X, Y.
        /// </summary>
        public void GetAllIdentsInOrder(out List<string> listIdents)
        {
            listIdents = new List<string>();
            if (_Items.Count == 0)
                return;

            List<Item> listItems = new List<Item>();
            GetAllItems(out listItems);

            // Get all items sorted based on the order they were added to this organizer.
            var sortedList = listItems.OrderBy(item => item.GetUniqueOrder());

            foreach (var item in sortedList)
                listIdents.Add(item.Symbol);
        }

        /// <summary>
        /// Skips the header category and the two special symbols, so the result holds only ordinary
        /// entries in display order.
        /// </summary>
        public void GetAllItems(out List<Item> listItems)
        {
            listItems = new List<Item>();
            if (_Items.Count > 0)
            {
                foreach (var category in _Items)
                {
                    foreach (var item in category.Items)
                    {
                        // Filter-out header and special items.
                        if ((category.CategoryName != "header") &&
                            (item.Symbol != "ALL_SELECTED_PORTFOLIOS" && item.Symbol != "ALL_COMPANIES"))
                        {
                            listItems.Add(item);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Matches on Symbol alone across all categories, header and special items included.
        /// </summary>
        public bool Contains(string identifier)
        {
            foreach (var category in Items)
            {
                foreach (var item in category.Items)
                {
                    if (item.Symbol == identifier)
                        return true;
                }
            }

            return false;
        }
        public Item GetFirstItem()
        {
            // Returns null when there are no items at all, otherwise the first item of the first
            // category.
            return GetCount() > 0 ? Items.First().Items.First() : null;
        }
        public Item GetLastItem()
        {
            return GetCount() > 0 ? Items.Last().Items.Last() : null;
        }
        public ItemCategory GetCategory(string categoryName)
        {
            return Items.FirstOrDefault(i => i.CategoryName == categoryName);
        }
        /// <summary>
        /// Counts every item in every category, header and special items included.
        /// </summary>
        public int GetCount()
        {
            int sum = 0;
            foreach (ItemCategory itemCategory in _Items)
            {
                foreach (Item item in itemCategory.Items)
                {
                    sum++;
                }
            }
            return sum;
        }
        public int GetCategoryCount()
        {
            return _Items.Count;
        }

        /// <summary>
        /// Searches only categories whose name equals cat exactly and returns the first match, or
        /// null.
        /// </summary>
        public Item FindItemBySymbol(string symbol, string cat)
        {
            foreach (var category in _Items)
            {
                if (cat == category.CategoryName)
                {
                    foreach (var item in category.Items)
                    {
                        if (item.Symbol == symbol)
                            return item;
                    }
                }
            }
            return null;
        }

        // First found instance in any category.
        public Item FindItemBySymbol(string symbol)
        {
            foreach (var category in _Items)
            {
                foreach (var item in category.Items)
                {
                    if (item.Symbol == symbol)
                        return item;
                }
            }
            return null;
        }
        /// <summary>
        /// Returns an empty string rather than null when nothing is current.
        /// </summary>
        public string GetSelectedItemSymbol()
        {
            if (_currentItem != null)
                return _currentItem.Symbol;
            return string.Empty;
        }

        public Item GetSelectedItem()
        {
            return _currentItem;
        }
        /// <summary>
        /// Each IsChecked = false goes through UncheckItem and raises that item's notification; the
        /// final UncheckAllItems then clears any checked entries not reached that way, resets the
        /// current item and notifies the widget once.
        /// </summary>
        public void DeselectAll()
        {
            //Deselect all the items
            foreach (var itemCategory in _Items)
            {
                foreach (var item in itemCategory.Items)
                    item.IsChecked = false;
            }
            UncheckAllItems();
        }

        public void InsertItem(int index, string displayText, string idText, string category, bool isChecked = false)
        {
            // The initializer sets Symbol and Name before IsChecked, so a new checked item enters
            // the organizer's checked list with its symbol already set, and in single-check mode
            // unchecks the others, before it is placed in a category.
            InsertItem(index, new Item(this) { Symbol = idText, Name = displayText, IsChecked = isChecked, CategoryName = category }, category);
        }
        public void AddItem(string displayText, string idText, string category, bool isChecked = false)
        {
            InsertItem(-1, new Item(this) { Symbol = idText, Name = displayText, IsChecked = isChecked, CategoryName = category }, category);
        }
        public void AddItem(Item item, string category)
        {
            InsertItem(-1, item, category);
        }
        public void InsertItem(int index, Item item, string category)
        {
            category = "";
            //Get the category that this item should be stored under if not add the category and create the category
            ItemCategory addToCategory = _Items.FirstOrDefault(c => c.CategoryName == category);
            // A missing category is created on demand and added after the existing ones.
            if (addToCategory == null)
            {
                addToCategory = new ItemCategory()
                {
                    CategoryName = category,
                    Items = new System.Collections.ObjectModel.ObservableCollection<Item>(),
                };
                _Items.Add(addToCategory);
            }
            var categoryItems = addToCategory.Items;

            // An index outside 0 to Count, including the -1 from AddItem, places the item
            // automatically: special items go to the very end, and any other item goes right after
            // the ordinary ones. Example: with A, B, ALL_COMPANIES present, a new C gets index 2,
            // giving A, B, C, ALL_COMPANIES.
            if (index < 0 || index > categoryItems.Count)
            {
                // Assign next available index in set, but skip "virtual" or special constituents.
                if (item.Symbol == "ALL_SELECTED_PORTFOLIOS" || item.Symbol == "ALL_COMPANIES")
                {
                    // Appended these to the end
                    index = categoryItems.Count;
                }
                else
                {
                    // We want to insert it after the last index, this in case we are in "No Benchmark" mode 
                    index = categoryItems.Where(x => x.Symbol != "ALL_SELECTED_PORTFOLIOS" && x.Symbol != "ALL_COMPANIES").Count();
                }
            }

            // An explicit index within 0 to Count is used as given, even if that puts an ordinary
            // item after a special one.
            categoryItems.Insert(index, item);
        }
        /// <summary>
        /// Matches with Equals, so a different instance with the same Name and Symbol also finds
        /// the entry. The method returns right after the first removal, so the loop never goes on
        /// over the changed collection.
        /// </summary>
        public Item RemoveItem(Item item)
        {
            foreach (var category in _Items)
            {
                //Find the item then remove the item
                foreach (var categoryItem in category.Items) //For each item in the items
                {
                    //If we found the item that has requested to be deleted
                    if (object.Equals(categoryItem, item))
                    {
                        bool selected = categoryItem.IsChecked;
                        //Removed the item from the category list
                        category.Items.Remove(item);
                        if (selected) //If the item that was deleted was selected we need to deselect it so the box on the right does not contain data
                            item.IsChecked = false;

                        //If the category is empty remove the category to from the list
                        if (category.Items.Count == 0)
                        {
                            _Items.Remove(category);
                        }

                        Item re = null; //The item that we want to return
                            
                        //If the deleleted item was the one be display then we should select the first in the list
                        if (selected && _Items.Count > 0 && _Items[0].Items.Count > 0)
                        {
                            re = _Items[0].Items[0];
                            re.IsChecked = true;
                        }

                        // Null means the removed item was not checked, or no item is left to take
                        // over the selection.
                        return re;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Iterates over snapshots made with ToList, so items and emptied categories can be removed
        /// inside the loop, and every item whose symbol is in idents is removed, not just the
        /// first.
        /// </summary>
        public void RemoveListIdents(List<string> idents)
        {
            foreach (var category in _Items.ToList())
            {
                //Find the items then remove them
                foreach (var categoryItem in category.Items.ToList()) //For each item in the items
                {
                    //If we found the item that has requested to be deleted
                    if (idents.Contains(categoryItem.Symbol))
                    {
                        bool selected = categoryItem.IsChecked;
                        //Removed the item from the category list
                        category.Items.Remove(categoryItem);
                        if (selected) //If the item that was deleted was selected we need to deselect it so the box on the right does not contain data
                            categoryItem.IsChecked = false;

                        //If the category is empty remove the category to from the list
                        if (category.Items.Count == 0)
                        {
                            _Items.Remove(category);
                        }

                        //If the deleleted item was the one be display then we should select the first in the list
                        if (selected)
                            if (_Items.Count > 0 && _Items[0].Items.Count > 0)
                            {
                                // Checking the first remaining item notifies the widget through
                                // CheckItem; when nothing is left, the widget is notified directly
                                // instead.
                                _Items[0].Items[0].IsChecked = true;
                            }
                            else
                            {
                                Widget.SelectionChanged();
                            }
                    }
                }
            }
        }

        //Removes all items
        public void Clear()
        {
            // Removing the categories does not touch the checked list, so UncheckAllItems follows
            // to clear it, reset the current item and notify the widget.
            _Items.Clear();
            UncheckAllItems();
        }

        //Sorts all the nested collections of items into sets by name
        //including special items if required.
        public void Sort(SortType sortType, int skipLast = 0)
        {
            foreach (var category in _Items)
            {
                List<Item> sortedCategoryItems = new List<Item>();
                // Count minus skipLast marks where the unsorted tail starts. Example: 5 items with
                // skipLast 2 sort the first 3 and keep the last 2 in place; a skipLast above the
                // count gives a negative anchor, so nothing is sorted and all items stay as they
                // were.
                int anchor = category.Items.Count - skipLast;

                // OrderBy and OrderByDescending are stable, so items with equal keys keep their
                // relative order.
                switch (sortType)
                {
                    case SortType.eSORT_ASCENDING_BY_ID:
                        // Sort and skip last elements if required. (exclude "special items")
                        sortedCategoryItems = category.Items.Take(anchor).OrderBy(item => item.Symbol)
                            // Now add the Skipped back on. (special items)
                            .Concat(category.Items.Skip(anchor))
                            .ToList();
                        break;
                    case SortType.eSORT_DESCENDING_BY_ID:
                        // Sort and skip last elements if required. (exclude "special items")
                        sortedCategoryItems = category.Items.Take(anchor).OrderByDescending(item => item.Symbol)
                            // Now add the Skipped back on. (special items)
                            .Concat(category.Items.Skip(anchor))
                            .ToList();
                        break;
                    case SortType.eSORT_ASCENDING_BY_NAME:
                        // Sort and skip last elements if required. (exclude "special items")
                        sortedCategoryItems = category.Items.Take(anchor).OrderBy(item => item.Name)
                            // Now add the Skipped back on. (special items)
                            .Concat(category.Items.Skip(anchor))
                            .ToList();
                        break;
                    case SortType.eSORT_DESCENDING_BY_NAME:
                        // Sort and skip last elements if required. (exclude "special items")
                        sortedCategoryItems = category.Items.Take(anchor).OrderByDescending(item => item.Name)
                            // Now add the Skipped back on. (special items)
                            .Concat(category.Items.Skip(anchor))
                            .ToList();
                        break;
                }

                // Reset internal items based on new sorting order.
                category.Items.Clear();
                // Clearing and re-adding in place keeps the same collection instance, so bindings
                // to it stay attached and see the new order.
                foreach (var item in sortedCategoryItems)
                    category.Items.Add(item);
            }
        }

        /// <summary>
        /// Makes the item current and notifies the widget even when it was already in the checked
        /// list; a null item does nothing at all.
        /// </summary>
        public void CheckItem(Item item)
        {
            if (item == null)
                return;

            _currentItem = item;

            if (!_CheckedItems.Contains(item))
            {
                if (_allowMultipleChecks)
                {
                    _CheckedItems.Add(item);
                }
                else
                {
                    // Copied to an array first because each IsChecked = false calls back into
                    // UncheckItem, which removes entries from _CheckedItems and would break a loop
                    // over the list itself.
                    var ToUncheck = new Item[_CheckedItems.Count];
                    _CheckedItems.CopyTo(ToUncheck);
                    foreach (var i in ToUncheck)
                        i.IsChecked = false;
                    _CheckedItems.Clear();
                    _CheckedItems.Add(item);
                }
            }

            if (Widget != null)
                Widget.SelectionChanged();
        }

        /// <summary>
        /// Raises no widget notification of its own. Removal uses Item.Equals, so the first entry
        /// with the same Name and Symbol is removed.
        /// </summary>
        public void UncheckItem(Item item)
        {
            if (item == _currentItem)
            {
                _currentItem = null;
            }
            _CheckedItems.Remove(item);
        }

        public void UncheckAllItems()
        {
            // Snapshotted for the same reason as in CheckItem, since each IsChecked = false
            // re-enters UncheckItem; the list is cleared afterwards in case an entry was not
            // removed that way.
            var ToUncheck = new Item[_CheckedItems.Count];
            _CheckedItems.CopyTo(ToUncheck);
            foreach (var item in ToUncheck)
                item.IsChecked = false;
            _currentItem = null;
            _CheckedItems.Clear();
            if (Widget != null)
                Widget.SelectionChanged();
        }


        public bool IsItemChecked(Item item)
        {
            foreach (Item check in _CheckedItems)
            {
                // Compares references, so only this exact instance counts; with no-select on, the
                // answer is false for every item.
                if (check == item && !_noselect)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Replacing the collection raises no PropertyChanged, unlike the two menu collections
        /// below.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<ItemCategory> Items
        {
            get { return _Items; }
            set { _Items = value; }
        }
        /// <summary>
        /// Returns the live list, not a copy, so callers see later changes, and changes they make
        /// skip the organizer's notifications.
        /// </summary>
        public List<Item> CheckedItems
        {
            get { return _CheckedItems; }
        }
        public bool MultiCheckMode()
        {
            return _allowMultipleChecks;
        }

        /// <summary>
        /// Assigning a new collection raises PropertyChanged for bindings; changes inside the
        /// collection are reported by the collection itself.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<System.Windows.Controls.MenuItem> BenchMarkMenuItems
        {
            get { return _BenchMarkMenuItems; }
            set
            {
                _BenchMarkMenuItems = value;
                OnPropertyChanged("BenchMarkMenuItems");
            }
        }
        public System.Collections.ObjectModel.ObservableCollection<System.Windows.Controls.Control> ToolsMenuItems
        {
            get { return _ToolsMenuItems; }
            set
            {
                _ToolsMenuItems = value;
                OnPropertyChanged("ToolsMenuItems");
            }
        }
    }
}
