/*
 * An editable combo box that keeps a most-recent-first list of search terms. The list is stored as
 * one comma-joined string under RecentSearchTerms in the application-specific registry store.
 * Terms load in the constructor and again whenever the control becomes visible. Pressing Enter
 * lowercases and trims the typed text, moves it to the front, caps the list at MaxEntries, selects
 * it and saves. Changing the selection runs the inherited command, and re-entering the
 * already-selected term runs it directly. _currentSearchTerms mirrors the last string loaded or
 * saved, so an unchanged store skips the reload.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    public class PersistedSearchComboBox : CommandComboBox
    {
        #region Members

        private const string RegistryKey = "RecentSearchTerms";

        /// <summary>
        /// Both the Enter handler and the reload use this cap.
        /// </summary>
        private const int MaxEntries = 100;

        private string _currentSearchTerms = string.Empty;

        #endregion
        #region Public Methods

        public PersistedSearchComboBox()
        {
            IsEditable = true;
            IsReadOnly = false;
            IsTextSearchEnabled = false;

            // handledEventsToo is true, so the handler still runs when an inner element has
            // already marked the key as handled.
            AddHandler(KeyDownEvent, new KeyEventHandler(HandleEnterKey), true);
            IsVisibleChanged += HandleIsVisibleChanged;
            LoadSearchTerms();
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// Loads the recent search terms from the settings store.
        /// </summary>
        private void LoadSearchTerms()
        {
            try
            {
                var searchTerms = Globals.ApplicationSpecificRegistry.ReadString(RegistryKey);
                // An empty store leaves the current items untouched. A string identical to the
                // last one loaded or saved means there is nothing new.
                if (string.IsNullOrEmpty(searchTerms) || searchTerms == _currentSearchTerms)
                {
                    return;
                }

                _currentSearchTerms = searchTerms;
                var searchTermsArray = searchTerms.Split(',');

                // With no selection, the stored list simply replaces all items.
                if (!(SelectedValue is string selection) || string.IsNullOrEmpty(selection))
                {
                    Items.Clear();
                    foreach (var searchTerm in searchTermsArray)
                    {
                        Items.Add(searchTerm);
                    }
                    return;
                }

	            // Obsolete items are collected first because removing from Items while enumerating
	            // it would throw.
	            var obsoleteItems = new System.Collections.Generic.List<string>();
                foreach (string item in Items)
                {
                    if (item != selection)
                    {
                        obsoleteItems.Add(item);
                    }
                }
	            foreach (var obsoleteItem in obsoleteItems)
	            {
		            Items.Remove(obsoleteItem);
	            }

                var alreadyPresent = false;
                // Rebuilds the list around the kept selection. For stored "b,a,c" with "a"
                // selected, Items goes from [a] to [b,a] to [b,a,c]. For stored "b,c" with "a"
                // selected, the selection ends up last, giving [b,c,a].
                for (var i = 0; i < searchTermsArray.Length; ++i)
                {
                    var searchTerm = searchTermsArray[i];
                    if (searchTerm == selection)
                    {
                        alreadyPresent = true;
                    }
                    else
                    {
                        Items.Insert(i, searchTerm);
                    }
                }

                // Trims at most one item from the end of the list.
                if (!alreadyPresent && Items.Count > MaxEntries)
                {
                    // remove the last item
                    Items.RemoveAt(Items.Count - 1);
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        private void SaveSearchTerms()
        {
            try
            {
                // An empty list is not written, so the store keeps its previous value.
                if (Items.Count == 0)
                {
                    return;
                }

                var stringBuilder = new StringBuilder();
                foreach (var item in Items)
                {
                    stringBuilder.Append(item);
                    stringBuilder.Append(',');
                }

                // Drops the trailing comma. The list holds at least one item, so the builder is
                // never empty here.
                stringBuilder.Remove(stringBuilder.Length - 1, 1);

                _currentSearchTerms = stringBuilder.ToString();
                Globals.ApplicationSpecificRegistry.WriteString(RegistryKey, _currentSearchTerms);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        #endregion

        #region Event Handlers
        private void HandleEnterKey(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    if (e.OriginalSource is System.Windows.Controls.TextBox textBox)
                    {
                        // Lowercasing and trimming make " Foo " and "foo" the same entry.
                        var text = textBox.Text.ToLower().Trim();
                        // Selecting the same item again would cause no selection change, so the
                        // command is run directly.
                        if (SelectedItem != null && SelectedItem.ToString() == text)
                        {
                            Execute();
                        }
                        else if (string.IsNullOrWhiteSpace(text))
                        {
                            // Whitespace-only input clears the text and the selection instead of
                            // being stored.
                            textBox.Text = "";
                            SelectedIndex = -1;
                        }
                        else
                        {
                            // Removing an existing copy first keeps each term once and moves it to
                            // the front.
                            if (Items.Contains(text))
                            {
                                Items.Remove(text);
                            }
                            Items.Insert(0, text);

                            // Only one item was inserted, so the list can exceed the cap by at
                            // most one. RemoveAt(MaxEntries) drops the entry in position 101.
                            if (Items.Count > MaxEntries)
                            {
                                Items.RemoveAt(MaxEntries);
                            }

                            // Setting SelectedIndex to 0 selects the new term. If a different item
                            // ends up selected, the selection change runs the command, and the
                            // updated list is then saved.
                            SelectedIndex = 0;
                            SaveSearchTerms();
                        }

                        // Selecting all the text lets the next typed search replace it.
                        textBox.SelectAll();
                    }
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        private void HandleIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                if ((bool) e.NewValue)
                {
                    // Reloading on show picks up terms saved elsewhere under the same key, such as
                    // by another instance of this control.
                    LoadSearchTerms();
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }
        #endregion
    }
}
