/*
 * Extends the compatible list box so that whichever item gets focus becomes the selected item.
 * Focus given to the box itself is passed on to the selected item, and the first item is selected
 * when none is.
 */
using EvtaTra.Utilities;
using EvtaTra.UIControls.VBCompatibleControls;
using System;
using System.Windows;
using System.Windows.Controls;

namespace BrataRex
{
    public class SmartAuditingListBox : CompatibleListBox
    {
        public SmartAuditingListBox()
        {
            //Make sure the OnGotFocus would get called when a ComboBoxItem/ListBoxItem get focus
            //This is a much simpler way than handling Loaded and hooking GotFocus on ComboBoxItem/ListBoxItem.
            AddHandler(GotFocusEvent, new RoutedEventHandler(OnControlGotFocus));
        }

        private void OnControlGotFocus(object sender, RoutedEventArgs routedEventArgs)
        {
            try
            {
                // Only focus on an item container changes the selection; focus on other
                // descendants is ignored.
                if (routedEventArgs.OriginalSource is ListBoxItem item)
                {
                    SelectedItem = item.DataContext;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        protected override void OnGotFocus(RoutedEventArgs e)
        {
            try
            {
                base.OnGotFocus(e);

                // Only focus on the box itself, not on an item, reaches this branch. An empty list
                // keeps focus on the box.
                if (IsFocused && Items.Count > 0)
                {
                    if (SelectedIndex == -1)
                    {
                        SelectedItem = Items[0];
                    }

                    FocusSelectedListItem();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

        }
    }
}
