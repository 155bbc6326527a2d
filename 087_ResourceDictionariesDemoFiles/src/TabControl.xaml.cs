/*
 * Backs a tab demo where the control is its own DataContext and the Completions collection
 * supplies the tab items. Three shared routed commands add, remove and move entries in that
 * collection, and buttons cycle the strip's placement, hide or show it, and reload the tab
 * control.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using BelreVo.Platform.Presentation;

namespace ResourceDictionaries.DemoFiles
{
    /// <summary>
    /// Interaction logic for TabControl.xaml
    /// </summary>
    public partial class TabControl : UserControl
    {
        /// <summary>
        /// Goes up on every add, so each new entry gets its own suffix and Remove finds the right
        /// item.
        /// </summary>
        private int count = 0;

        public TabControl()
        {
            this.Completions = new ObservableCollection<string>();
            // This is set before InitializeComponent so that bindings built from the markup
            // resolve against this instance.
            this.DataContext = this;
            InitializeComponent();
        }

        private void CommandBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        private void CommandBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // The commands are static fields, so this comparison is by reference and works for
            // every instance.
            if (e.Command == AddTab)
            {
                this.Completions.Add(Convert.ToString("asdlkfjalsdjfasdfasdfasdfasdflas" + this.count));
                this.count++;
            }
            else if (e.Command == RemoveTab)
            {
                // A null or unmatched parameter makes Remove do nothing and return false.
                this.Completions.Remove(e.Parameter as string);
            }
            else if (e.Command == MoveTab)
            {
                var movedEvent = e.Parameter as TabMovedEventArgs;
                // The item is removed before the insert, so ToIndex counts positions in the
                // shortened list.
                this.Completions.Remove(movedEvent.MoveItem as string);
                this.Completions.Insert(movedEvent.ToIndex, movedEvent.MoveItem as string);
            }
        }

        public CollectionView ViewSource { get; set; }

        public string Collected { get; set; }

        public ObservableCollection<string> Completions { get; set; }

        public static RoutedCommand AddTab = new RoutedCommand();
        public static RoutedCommand RemoveTab = new RoutedCommand();
        public static RoutedCommand MoveTab = new RoutedCommand();

        private void ReloadButton_Click(object sender, RoutedEventArgs e)
        {
            // Removing the control from the grid and adding it back re-adds it at the end of
            // Children and loads it again.
            this.grid.Children.Remove(this.tabControl);
            this.grid.Children.Add(this.tabControl);
        }

        private void ToggleLeftTop_Click(object sender, RoutedEventArgs e)
        {
            // The cast reaches the framework TabControl type, because this class uses the same
            // name.
            var strip = (System.Windows.Controls.TabControl)this.tabControl;
            // Each click moves the strip one step: Top, Right, Bottom, Left, then Top again.
            if (strip.TabStripPlacement == Dock.Top)
                strip.TabStripPlacement = Dock.Right;
            else if (strip.TabStripPlacement == Dock.Right)
                strip.TabStripPlacement = Dock.Bottom;
            else if (strip.TabStripPlacement == Dock.Bottom)
                strip.TabStripPlacement = Dock.Left;
            else
                strip.TabStripPlacement = Dock.Top;
        }

        private void ToggleTabStripVisibility_Click(object sender, RoutedEventArgs e)
        {
            if (this.tabControl.TabStripVisibility == Visibility.Collapsed)
                this.tabControl.TabStripVisibility = Visibility.Visible;
            else
                this.tabControl.TabStripVisibility = Visibility.Collapsed;
        }
    }
}
