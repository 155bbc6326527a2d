/*
 * Demo page hosting two tab controls, each with its own ObservableCollection of MyTab items seeded
 * with Tab1 to Tab5. Three static routed commands (add, remove, move) are handled here, and their
 * CanExecute handlers always allow them. Each Executed handler compares e.Source with TabControl1
 * and TabControl2 to pick which collection to change, so a command from any other source changes
 * nothing. Because the collections are observable, the tab controls show each change without
 * further code.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.ApplicationInterface;
using System.Collections.Generic;
using System.Windows.Input;
using BelreVo.Platform.Presentation;
using System.Collections.ObjectModel;

namespace HDA.Demos
{
    /// <summary>
    /// Minimal item type; its Name is the only data a tab carries.
    /// </summary>
    public class MyTab
    {
        public string Name { get; set; }
    }

    public partial class ComponentTabControlDemo : Page
    {
        public ObservableCollection<MyTab> MyTabs1 { get; set; }
        public ObservableCollection<MyTab> MyTabs2 { get; set; }

        public static RoutedCommand AddTabCommand = new RoutedCommand();
        public static RoutedCommand RemoveTabCommand = new RoutedCommand();
        public static RoutedCommand MoveTabCommand = new RoutedCommand();

        public ComponentTabControlDemo()
        {
            MyTabs1 = new ObservableCollection<MyTab>() { new MyTab { Name = "Tab1" }, new MyTab { Name = "Tab2" }, new MyTab { Name = "Tab3" }, new MyTab { Name = "Tab4" }, new MyTab { Name = "Tab5" } };
            MyTabs2 = new ObservableCollection<MyTab>() { new MyTab { Name = "Tab1" }, new MyTab { Name = "Tab2" }, new MyTab { Name = "Tab3" }, new MyTab { Name = "Tab4" }, new MyTab { Name = "Tab5" } };

            DataContext = this;

            InitializeComponent();
        }

        /// <summary>
        /// These are the next numbers used for new tab names in each control. They start at 6
        /// because Tab1 to Tab5 are preset, so the first add in TabControl1 yields "Tab6", then
        /// "Tab7". Removing tabs never lowers them, so names are not reused.
        /// </summary>
        int count1 = 6;
        int count2 = 6;
        private void AddTabBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
            // Marking the event handled stops the CanExecute query from routing further up the
            // element tree.
            e.Handled = true;
        }

        private void AddTabBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            if (e.Source == TabControl1)
            {
                MyTabs1.Add(new MyTab { Name = "Tab" + count1.ToString() });
                count1++;
            }
            else if (e.Source == TabControl2)
            {
                MyTabs2.Add(new MyTab { Name = "Tab" + count2.ToString() });
                count2++;
            }
        }

        private void RemoveTabBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
            e.Handled = true;
        }

        private void RemoveTabBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // The tab to close arrives as the command parameter, and a missing or non-MyTab
            // parameter is ignored. Remove matches by reference, so only that exact instance is
            // taken out.
            MyTab t = e.Parameter as MyTab;
            if (t != null)
            {
                if (e.Source == TabControl1)
                {
                    MyTabs1.Remove(t);
                }
                else if (e.Source == TabControl2)
                {
                    MyTabs2.Remove(t);
                }
            }
        }

        private void MoveTabBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
            e.Handled = true;
        }

        /// <summary>
        /// The tab control executes MoveTab with the TabMovedEventArgs of a tab dragged to its new
        /// place.
        /// </summary>
        private void MoveTabBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            var args = e.Parameter as TabMovedEventArgs;

            if (args != null)
            {
                var tab = args.MoveItem as MyTab;
                var fromIndex = args.FromIndex;
                var toIndex = args.ToIndex;

                if (e.Source == TabControl1)
                {
                    // The tab is removed first and then inserted at ToIndex, which must lie
                    // between 0 and the shortened count or Insert throws
                    // ArgumentOutOfRangeException. For example, moving Tab1 from index 0 to index
                    // 2 in Tab1..Tab5 gives Tab2, Tab3, Tab1, Tab4, Tab5.
                    MyTabs1.Remove(tab);
                    MyTabs1.Insert(toIndex, tab);
                }
                else if (e.Source == TabControl2)
                {
                    MyTabs2.Remove(tab);
                    MyTabs2.Insert(toIndex, tab);
                }
            }
        }
    }
}
