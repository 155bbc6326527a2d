/*
 * Code-behind for the log tree, which reads and changes the static TreeLogViewModel directly
 * instead of going through DataContext. Once the tree loads, it listens for new top-level entries
 * and scrolls the newest one into view. The buttons copy the log text, clear it, save it as HTML,
 * open a fixed web page, and select the array candidates named by a hyperlink's Tag.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    /// <summary>
    /// Interaction logic for TreeLogControl.xaml
    /// </summary>
    public partial class TreeLogControl : UserControl
    {
        public TreeLogControl()
        {
            InitializeComponent();
            trvLog.Loaded += SetUpCollectionBinding;
        }

        private void SetUpCollectionBinding(object sender, EventArgs e)
        {
            // Root may still be null when the tree loads; in that case no scrolling is hooked up
            // for that load.
            if (TreeLogViewModel.Root != null)
                TreeLogViewModel.Root.Children.CollectionChanged += ScrollToBottomOfView;
        }

        private void CopyAll_Click(object sender, RoutedEventArgs e)
        {
            Clipboard.SetText(TreeLogViewModel.ToString());
        }

        private void ClearLog_Click(object sender, RoutedEventArgs e)
        {
            TreeLogViewModel.Clear();
        }

        private void ScrollToBottomOfView(object sender, EventArgs e)
        {
            if (TreeLogViewModel.Root == null)
                return;
            int count = TreeLogViewModel.Root.Children.Count;
            if (count < 1)
                return;
            var item = TreeLogViewModel.Root.Children[count - 1];
            // The container is null when the tree has not generated it yet, and then no scrolling
            // happens.
            var tvItem = trvLog.ItemContainerGenerator.ContainerFromItem(item) as TreeViewItem;
            if (tvItem != null) tvItem.BringIntoView();
        }

        private void SaveAs_Click(object sender, RoutedEventArgs e)
        {
            TreeLogToHTMLViewModel.Save(TreeLogViewModel.Root);
        }
        private void ShowArrayCandidatesHyperlink_Click(object sender, RoutedEventArgs e)
        {
            OptimizerHandlerViewModel.SelectArrayCandidatesInWrkSht(((Hyperlink)sender).Tag.ToString());
        }

        private void TwikiLink_Click(object sender, RoutedEventArgs e)
        {
            Process.Start("https://docs.example/oa/pages/20473");
        }
    }
}
