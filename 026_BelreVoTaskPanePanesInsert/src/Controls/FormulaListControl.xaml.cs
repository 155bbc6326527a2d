/*
 * Code-behind for the formula list pane. It records which formula container was last selected in
 * either list box, keeps that element visible when the list is resized, and can scroll the main
 * list back to its first entry through ResetScroll. Keyboard handlers move focus between tree
 * group headers and the formula list boxes nested in them, select a row when Tab lands on it and
 * send focus back to the search box on Enter. Other handlers toggle source filters and narrow a
 * list's selection to one formula, and most of them log exceptions rather than letting them
 * escape.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert.Controls {
    /// <summary>
    /// Interaction logic for FormulaListControl.xaml
    /// </summary>
    public partial class FormulaListControl : UserControl {
        /// <summary>
        /// Holds the OriginalSource of the latest Selected routed event from either list box, which
        /// is the container element rather than its data; it stays null until the first selection
        /// and is only replaced by later ones.
        /// </summary>
        private object _lastSelectedFormula;

        // Using a DependencyProperty as the backing store for ResetScroll.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ResetScrollProperty =
            DependencyProperty.Register(
                nameof(ResetScroll),
                typeof(bool),
                typeof(FormulaListControl),
                new PropertyMetadata(false, new PropertyChangedCallback(ResetScrollPropertyChangedCallback)));

        /// <summary>
        /// Defaults to false, and only a change to true triggers a scroll. WPF calls the changed
        /// callback only when the value actually changes, so the value must go back to false before
        /// another true takes effect.
        /// </summary>
        public bool ResetScroll {
            get => (bool) GetValue(ResetScrollProperty);
            set => SetValue(ResetScrollProperty, value);
        }

        private static void ResetScrollPropertyChangedCallback(DependencyObject obj, DependencyPropertyChangedEventArgs e) {
            // Nothing happens when the new value is false or when the list is empty and Items[0]
            // would not exist.
            if ((bool) e.NewValue && obj is FormulaListControl self && self.ListDisplayListBox.Items.Count > 0) {
                // if We dont scroll it manually then, the combobox will try to scroll to the item but wont have finished populating
                // causing it to scroll to a huge pixel area
                self.ListDisplayListBox.ScrollIntoView(self.ListDisplayListBox.Items[0]);
            }
        }

        public FormulaListControl() {
            try {
                InitializeComponent();

                // The final true argument registers the handler for handled events too, so
                // selections that an inner control already marked handled are still recorded in
                // _lastSelectedFormula.
                ListDisplayListBox.AddHandler(ListBoxItem.SelectedEvent, new RoutedEventHandler(FormulaItemSelected), true);
                RecentFormulaListBox.AddHandler(ListBoxItem.SelectedEvent, new RoutedEventHandler(FormulaItemSelected), true);
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        /// <summary>
        /// Consumes a mouse-wheel event and raises a fresh copy with the same device, timestamp and
        /// delta on the sender's logical parent, so scrolling continues in an outer container. An
        /// event that is already handled is left alone, and when the parent is not a UIElement the
        /// wheel input is dropped.
        /// </summary>
        private void PropagateEventToParent(object sender, MouseWheelEventArgs e) {
            if (e.Handled) {
                return;
            }
            e.Handled = true;
            var eventArg = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) {
                RoutedEvent = MouseWheelEvent,
                Source = sender
            };
            if (((Control) sender).Parent is UIElement parent) {
                parent.RaiseEvent(eventArg);
            }
        }

        /// <summary>
        /// Marking the preview handled keeps the list box and its items from processing a
        /// right-button press on the main formula list.
        /// </summary>
        private void ListDisplayListBox_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e) {
            e.Handled = true;
        }

        private void FormulaItemSelected(object sender, RoutedEventArgs e) {
            try {
                _lastSelectedFormula = e.OriginalSource;
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        private void OnSpaceKeyToggleSourceFilter(object sender, System.Windows.Input.KeyEventArgs e) {
            try {
                // Only a Space press on a menu item that itself holds focus toggles its source
                // filter; the menu item's DataContext is expected to be a SourceFilterViewModel.
                if (e.Key != Key.Space || !(sender is MenuItem menuItem) || !menuItem.IsFocused) {
                    return;
                }
                (menuItem.DataContext as SourceFilterViewModel).ToggleEnabled();
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        private void OnMouseToggleSourceFilter(object sender, MouseButtonEventArgs e) {
            try {
                // Only the first SourceCheckBox among the DockPanel's direct children is toggled;
                // a panel without one does nothing.
                foreach (object item in ((DockPanel) sender).Children) {
                    if (item is SourceCheckBox) {
                        ((SourceCheckBox) item).ToggleSource();
                        break;
                    }
                }
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        private void OnFormulaListSizeChanged(object sender, SizeChangedEventArgs e) {
            try {
                // Resizing can push the last selected row out of view, so it is brought back each
                // time the list's size changes.
                ScrollSelectedFormulaIntoView();
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        /// <summary>
        /// If the last selected formula is still in the list ensure it is visible
        /// </summary>
        private void ScrollSelectedFormulaIntoView() {
            // A null field means nothing has been selected yet. Any container type other than
            // TreeViewItem or ListBoxItem throws, and the size-change handler logs that exception.
            if (_lastSelectedFormula != null) {
                if (_lastSelectedFormula is TreeViewItem || _lastSelectedFormula is ListBoxItem) {
                    ((FrameworkElement) _lastSelectedFormula).BringIntoView();
                } else {
                    throw new InvalidCastException("Wrong type of Formula item: " + _lastSelectedFormula.GetType().Name);
                }
            }
        }

        private void ClearSearchButton_Click(object sender, RoutedEventArgs e) {
            // Clearing the selection and then the template's editable text box empties both the
            // chosen entry and the typed text of the search combo box.
            SearchBox.SelectedIndex = -1;
            ((TextBox) SearchBox.Template.FindName("PART_EditableTextBox", SearchBox)).Text = string.Empty;
        }

        private void FormulaListInTreeKeyDown(object sender, KeyEventArgs e) {
            try {
                // Wire up left arrow key to move to the parent tree item
                if (e.Key == Key.Left) {
                    // Get the focused element and take out the element selection from it
                    if (Keyboard.FocusedElement is UIElement element) {
                        // The focused element may be the FormulaListBox itself or a row inside it;
                        // every selected formula in that list is deselected before focus leaves
                        // it.
                        FormulaListBox listbox = element as FormulaListBox ?? UIHelper.FindVisualParent<FormulaListBox>(element);
                        if (listbox != null) {
                            foreach (object childItem in listbox.Items) {
                                if (childItem is FormulaDefinitionViewModel vm && vm.IsSelected) {
                                    vm.IsSelected = false;
                                }
                            }
                        }

                        // With fewer than two TreeViewItem ancestors above the focused element,
                        // the method returns without moving focus and the key stays unhandled,
                        // although the deselection above has already happened.
                        TreeViewItem item = UIHelper.FindVisualParent<TreeViewItem>(element);

                        if (item == null) {
                            return;
                        }

                        item = UIHelper.FindVisualParent<TreeViewItem>(item); // The one we are looking for is actually one level above

                        if (item == null) {
                            return;
                        }

                        // Focus the parent item
                        item.Focus();

                        // Marking the key handled keeps it from also going through the tree's own
                        // key handling after focus has moved.
                        e.Handled = true;
                    }
                }
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        private void TreeViewSelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e) {
            try {
                object oldItem = e.OldValue;
                object newItem = e.NewValue;

                // Acts only when the tree selection moves from a GroupViewModel to a
                // FormulaListGroupViewModel; the FormulaListBox is searched for below the focused
                // element.
                if (oldItem is GroupViewModel && newItem is FormulaListGroupViewModel) {
                    FormulaListBox formulaList = UIHelper.FindVisualChild<FormulaListBox>(Keyboard.FocusedElement as UIElement);
                    if (formulaList == null) {
                        return;
                    }

                    // Either pick the selected box, or the first one
                    bool found = false;
                    for (int i = 0; i < formulaList.Items.Count; i++) {
                        // ContainerFromIndex returns null for rows whose containers have not been
                        // generated, so those rows are skipped, and the first generated row that
                        // is selected gets focus.
                        if (formulaList.ItemContainerGenerator.ContainerFromIndex(i) is FormulaListBoxItem formula && formula.IsSelected) {
                            formula.Focus();
                            found = true;
                            break;
                        }
                    }

                    // If we didn't find anything, and we have items in the list, select the first
                    if (!found) {
                        // With an empty list, or no generated first container, nothing is
                        // selected. Selecting the first container runs
                        // FormulaListBox.OnSelectionChanged, which sets that row's view model
                        // IsSelected.
                        if (formulaList.ItemContainerGenerator.ContainerFromIndex(0) is FormulaListBoxItem formula) {
                            formula.IsSelected = true;
                        }
                    }

                    e.Handled = true;
                }
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        public void SelectOnlyFormula(object sender, EventArgs args) {
            try {
                // Walks from the clicked context-menu item to the menu's placement target, which
                // must be a DockPanel, then up to the enclosing ListBoxItem and ListBox.
                if (sender is MenuItem menuItem && menuItem.Parent is System.Windows.Controls.ContextMenu menu && menu.PlacementTarget is DockPanel dockPanel) {
                    var item = SidebarUtilities.FindParent<ListBoxItem>(dockPanel);
                    var listbox = SidebarUtilities.FindParent<ListBox>(dockPanel);
                    if (listbox != null && item != null) {
                        // Assigning SelectedItem replaces the list's whole selection with this one
                        // formula's data.
                        listbox.SelectedItem = item.DataContext;
                    }
                }
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        private void FormulaListControl_PreviewTabKeyUp(object sender, KeyEventArgs e) {
            try {
                if (e.Key == Key.Tab) {
                    // When Tab moves focus onto a formula row, that row is selected so that
                    // keyboard focus and selection match.
                    if (Keyboard.FocusedElement is FormulaListBoxItem listBoxItem) {
                        listBoxItem.IsSelected = true;
                    }
                }
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        /// <summary>
        /// Handles the preview KeyUp for FormulaListBoxes, and focuses the main search box when [Enter] is hit
        /// </summary>
        private void ContentControl_PreviewKeyUp(object sender, KeyEventArgs e) {
            try {
                // Acting on key-up lets whatever the Enter key-down triggered finish before focus
                // moves; a SearchBox that is not a PersistedSearchComboBox is left alone.
                if (e.Key == Key.Return) {
                    // Always put focus back into the search box
                    if (FindName("SearchBox") is PersistedSearchComboBox searchBox) {
                        Keyboard.Focus(searchBox);
                    }
                }
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }
    }
}
