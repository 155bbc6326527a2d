/*
 * A sortable list view with VB ListBox-style members for reading and setting the selection by
 * index or text, and for multi-selection through Selected and SetSelected.
 * BuildContentWithCollectionObject binds a two-dimensional string array row by row to the GridView
 * columns by position and records first-column keys. List(row, column) reads from that same array.
 * One class-wide handler on ListBoxItem forwards each double click to the CompatibleListBox that
 * owns the item, and that list raises its bubbling ListBoxItemDoubleClicked event with the item as
 * source.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using EvtaTra.Models;
    using EvtaTra.Utilities;

    public class CompatibleListBox : ClickToSortListView
    {
        public static readonly RoutedEvent ListBoxItemDoubleClickedEvent = EventManager.RegisterRoutedEvent("ListBoxItemDoubleClicked", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CompatibleListBox));

        /// <summary>
        /// The array last bound by BuildContentWithCollectionObject; List(row, column) reads from
        /// it.
        /// </summary>
        private string[,] _bound2DArray;
        /// <summary>
        /// Maps first-column text to the index of the first row that has that text.
        /// </summary>
        private Dictionary<string, int> _textIndexMapping;
        /// <summary>
        /// Created on first use by Selected and reused after that.
        /// </summary>
        private SelectedCollection _selectedCollection;

        static CompatibleListBox()
        {
            // Class handlers apply to every ListBoxItem in the application; a single one is
            // registered for the type. OnListBoxItemDoubleClicked filters each event down
            // to items under this list.
            EventManager.RegisterClassHandler(typeof(ListBoxItem), Control.MouseDoubleClickEvent, new RoutedEventHandler(OnAnyListBoxItemDoubleClicked));
        }

        private static void OnAnyListBoxItemDoubleClicked(object sender, RoutedEventArgs e)
        {
            ListBoxItem item = sender as ListBoxItem;
            // ItemsControlFromItemContainer returns the control that generated the item, so items
            // of any other list type are ignored.
            CompatibleListBox owner = item == null ? null : ItemsControl.ItemsControlFromItemContainer(item) as CompatibleListBox;
            if (owner != null)
            {
                owner.OnListBoxItemDoubleClicked(sender, e);
            }
        }

        public event RoutedEventHandler ListBoxItemDoubleClicked
        {
            add { this.AddHandler(ListBoxItemDoubleClickedEvent, value); }
            remove { this.RemoveHandler(ListBoxItemDoubleClickedEvent, value); }
        }

        public int ListCount
        {
            get { return this.Items.Count; }
        }

        public string Text
        {
            get { return Value; }
            set { Value = value; }
        }

        public int ListIndex
        {
            get { return this.SelectedIndex; }
            set { this.SelectedIndex = value; }
        }

        public string Value
        {
            get
            {
                // With several items selected, SelectedItem is the first item of the selection.
                return UIExtensions.SafeToString(this.SelectedItem);
            }
            set
            {
                // IndexOf compares with Equals, so a string matches an equal string item. Rows
                // bound from a 2-D array are string[] items, so they never match, and the
                // selection stays as it is.
                int index = this.Items.IndexOf(value);
                // Setting SelectedItem replaces the whole selection. The step is skipped when the
                // item is already selected, so an existing multi-selection that includes it is
                // kept.
                if (index >= 0 && !this.SelectedItems.Contains(this.Items[index]))
                {
                    this.SelectedItem = this.Items[index];
                }
            }
        }

        public bool Enabled
        {
            get { return this.IsEnabled; }
            set { this.IsEnabled = value; }
        }

        public int HelpContextID { get; set; }

        public SelectedCollection Selected
        {
            get
            {
                _selectedCollection = _selectedCollection ?? new SelectedCollection(this);
                return _selectedCollection;
            }
        }

        public void Clear()
        {
            this.Items.Clear();
        }

        public void FocusSelectedListItem()
        {
            // ContainerFromItem returns null for an item whose container hasn't been generated,
            // for example one scrolled out of a virtualized view; the method then does nothing.
            if (this.SelectedItem == null)
            {
                return;
            }

            try
            {
                ListBoxItem item = this.ItemContainerGenerator.ContainerFromItem(this.SelectedItem) as ListBoxItem;
                if (item == null)
                {
                    return;
                }

                item.Focus();
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
        }

        public void SetFocus()
        {
            this.Focus();
        }

        public void SetList(ICollection collection)
        {
            // A null collection leaves the current items in place; an empty collection clears
            // them.
            if (collection == null)
            {
                return;
            }

            // Items can only be edited while ItemsSource is null, so this method and AddItem need
            // a list that BuildContentWithCollectionObject hasn't bound.
            this.Items.Clear();
            foreach (object item in collection)
            {
                this.Items.Add(item);
            }
        }

        /// <summary>
        /// Reads the bound array by position, so BuildContentWithCollectionObject must have run
        /// first.
        /// </summary>
        public string List(int rowIndex, int columnIndex)
        {
            return _bound2DArray[rowIndex, columnIndex];
        }

        public string List(int rowIndex)
        {
            return this.Items[rowIndex].ToString();
        }

        public void AddItem(string value)
        {
            this.Items.Add(value);
        }

        public void SetSelected(int index, bool value)
        {
            // Adding to SelectedItems keeps the rest of the selection, unlike setting Value, and
            // WPF allows this only when SelectionMode isn't Single. Both branches do nothing when
            // the item is already in the requested state.
            if (value && !this.SelectedItems.Contains(this.Items[index]))
            {
                this.SelectedItems.Add(this.Items[index]);
                return;
            }

            if (!value && this.SelectedItems.Contains(this.Items[index]))
            {
                this.SelectedItems.Remove(this.Items[index]);
            }
        }

        public void SetSelected(long index, bool value)
        {
            // Convert.ToInt32 throws OverflowException for values outside the int range.
            SetSelected(Convert.ToInt32(index), value);
        }

        /// <summary>
        /// Does nothing unless the argument is a string[,] whose column count equals the GridView's
        /// column count. A list without a GridView counts as zero columns. Example: a 3×2 array
        /// binds only to a view with 2 columns and gives 3 rows whose cells show row[0] and row[1].
        /// </summary>
        public void BuildContentWithCollectionObject(object collectionObj)
        {
            string[,] array = collectionObj as string[,];
            if (array == null)
            {
                return;
            }

            if (!Does2DArrayColomnMatchViewColumn(array))
            {
                return;
            }

            SetDisplayMemberBindingForGridView();
            ArrayVisitor<string> rows = new ArrayVisitor<string>(array);
            // The first column is used as a key. A repeated key keeps the index of its first row.
            PreparePrimaryKeyIndexMapping(rows);
            // The rows are enumerated as one string[] per array row, as the IEnumerable<string[]>
            // parameter above shows.
            this.ItemsSource = rows;
            _bound2DArray = array;
        }

        protected virtual void NotifyListBoxItemDoubleClicked(ListBoxItem source)
        {
            this.RaiseEvent(new RoutedEventArgs(ListBoxItemDoubleClickedEvent, source));
        }

        private void PreparePrimaryKeyIndexMapping(IEnumerable<string[]> convertedArray)
        {
            if (convertedArray == null)
            {
                return;
            }

            if (_textIndexMapping == null)
            {
                _textIndexMapping = new Dictionary<string, int>();
            }

            // Cleared on each build, so keys from an earlier array don't linger.
            _textIndexMapping.Clear();
            int index = 0;
            foreach (string[] row in convertedArray)
            {
                // Example: rows whose first cells are "a", "b", "a" give a→0 and b→1.
                if (!_textIndexMapping.ContainsKey(row[0]))
                {
                    _textIndexMapping.Add(row[0], index);
                }
                index++;
            }
        }

        private bool Does2DArrayColomnMatchViewColumn(string[,] array)
        {
            if (array == null)
            {
                return false;
            }

            int arrayColumnCount = array.GetLength(1);
            int viewColumnCount = GetColumnCount();
            return arrayColumnCount == viewColumnCount;
        }

        private void SetDisplayMemberBindingForGridView()
        {
            GridView gridView = View as GridView;
            if (gridView == null)
            {
                return;
            }

            for (int i = 0; i < gridView.Columns.Count; i++)
            {
                // The path "[i]" indexes into each row's string[], so column 0 shows row[0],
                // column 1 shows row[1], and so on.
                gridView.Columns[i].DisplayMemberBinding = new Binding("[" + i.ToString() + "]");
            }
        }

        private int GetColumnCount()
        {
            GridView gridView = View as GridView;
            if (gridView != null)
            {
                return gridView.Columns.Count;
            }

            return 0;
        }

        private void OnListBoxItemDoubleClicked(object sender, RoutedEventArgs e)
        {
            if (!UIExtensions.IsFromChildOf<CompatibleListBox>(e, this))
            {
                return;
            }

            ListBoxItem item = sender as ListBoxItem;
            if (item == null)
            {
                return;
            }

            // The double-clicked item becomes the source seen by ListBoxItemDoubleClicked
            // handlers.
            NotifyListBoxItemDoubleClicked(item);
        }

        /// <summary>
        /// Gives VB-style indexed access, Selected[i], to whether item i is in the parent's
        /// selection. Setting it adds or removes only that item and leaves the rest of the
        /// selection alone.
        /// </summary>
        public class SelectedCollection
        {
            private readonly ListBox _parentListBox;

            public SelectedCollection(ListBox parentListBox)
            {
                _parentListBox = parentListBox;
            }

            public bool this[int i]
            {
                get
                {
                    return _parentListBox.SelectedItems.Contains(_parentListBox.Items[i]);
                }
                set
                {
                    if (value && !_parentListBox.SelectedItems.Contains(_parentListBox.Items[i]))
                    {
                        _parentListBox.SelectedItems.Add(_parentListBox.Items[i]);
                        return;
                    }

                    if (!value && _parentListBox.SelectedItems.Contains(_parentListBox.Items[i]))
                    {
                        _parentListBox.SelectedItems.Remove(_parentListBox.Items[i]);
                    }
                }
            }
        }
    }
}
