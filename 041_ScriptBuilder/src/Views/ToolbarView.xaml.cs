/*
 * When the wired routed event fires, asks the view model to rebuild its tools menu list; nothing
 * happens if the DataContext is not an ApplicationViewModel.
 */
using System.Windows;
using System.Windows.Controls;

namespace ScriptBuilder.Views
{
  /// <summary>
  ///   Interaction logic for ToolbarView.xaml
  /// </summary>
  public partial class ToolbarView : UserControl
  {
    public ToolbarView()
    {
      this.InitializeComponent();
    }

    private void UpdateToolsMenuList(object sender, RoutedEventArgs e)
    {
      ApplicationViewModel appVM = this.DataContext as ApplicationViewModel;
      appVM?.ResetToolsMenuList();
    }
  }
}
