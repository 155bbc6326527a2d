/*
 * Code-behind for a list of checkable actions. Both buttons reach the view model only by casting
 * DataContext to ActionsViewModel, and they do nothing when DataContext is null or of another
 * type. Running the checked actions is left entirely to the view model.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    /// <summary>
    /// Interaction logic for ActionsControl.xaml
    /// </summary>
    public partial class ActionsControl : UserControl
    {
        public ActionsControl()
        {
            try
            {
                InitializeComponent();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void ClearChecked_Click(object sender, RoutedEventArgs e)
        {
            if (!(DataContext is ActionsViewModel viewModel))
                return;

            viewModel.ClearChecked();
            // The refresh rebuilds the item views so that cleared check boxes show, because the
            // view model call alone may not update the list.
            ActionsList.Items.Refresh();
        }

        private void RunSelected_Click(object sender, RoutedEventArgs e)
        {
            if (!(DataContext is ActionsViewModel viewModel))
                return;

            viewModel.RunSelected();
        }
    }
}
