using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Threading;
using GalaSoft.MvvmLight.Messaging;

namespace ScriptBuilder
{
  /// <summary>
  ///   Interaction logic for ComponentsView.xaml
  /// </summary>
  public partial class ComponentsView : UserControl
  {
    //NOTE: ONLY USED FOR THE APP TREE AUTO ADD
    private Point _lastMouseDown;
    private ApplicationViewModel _appVM;

    public ComponentsView()
    {
      this.InitializeComponent();
    }

    private void ComponentsViewLoaded(object sender, RoutedEventArgs e)
    {
      _appVM = this.DataContext as ApplicationViewModel;

      // List refreshes are posted to the dispatcher because the message may arrive off the UI
      // thread.
      Messenger.Default.Register<ApplicationViewModel.ComponentMessage>(this, delegate (ApplicationViewModel.ComponentMessage m) {
        this.Dispatcher.BeginInvoke((Action)(() => {
          ComponentsListBox.Items.Refresh();
        }), new object[0]);
      });
    }

    private void AdditionalDisplaysDoubleClick(object sender, MouseButtonEventArgs e)
    {
      // Throws if the double-clicked item's header is not an AdditionalDisplaysTree.
      AdditionalDisplaysTree toSend = (sender as TreeViewItem).Header as AdditionalDisplaysTree;
      if (toSend.Id != null)
      {
        _appVM.AddComponentCommand.Execute(toSend.Id);
      }
    }

    /// <summary>
    /// For initializing the position and starting the drag
    /// </summary>

    private void TreePreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
    {
      if (e.ChangedButton == MouseButton.Left)
      {
        _lastMouseDown = e.GetPosition(AdditionalDisplaysTree);
      }
    }

    /// <summary>
    /// For checking if the drag is necessary and continuing it
    /// </summary>
    private void TreeMouseMove(object sender, MouseEventArgs e)
    {
      if (e.LeftButton == MouseButtonState.Pressed)
      {
        Point currPos = e.GetPosition(AdditionalDisplaysTree);
        // The drag starts only after the pointer moves more than 10 units on either axis from the
        // press point, so clicks and small jitters don't start one.
        if (Math.Abs(currPos.X - _lastMouseDown.X) > 10.0 || Math.Abs(currPos.Y - _lastMouseDown.Y) > 10.0)
        {
          AdditionalDisplaysTree item = (AdditionalDisplaysTree)AdditionalDisplaysTree.SelectedItem;
          if (item != null && item.Id != null)
          {
            // The custom format name must match the one TreeDrop and TreeDragEnter check.
            DataObject dragData = new DataObject("AdditionalDisplaysDrag", item.Id);
            DragDrop.DoDragDrop(AdditionalDisplaysTree, dragData, DragDropEffects.Copy);
          }
        }
      }
    }

    /// <summary>
    /// For completing the drag and attempting the operation
    /// </summary>
    private void TreeDrop(object sender, DragEventArgs e)
    {
      if (e.Data.GetDataPresent("AdditionalDisplaysDrag"))
      {
        _appVM.AddComponentCommand.Execute(e.Data.GetData("AdditionalDisplaysDrag") as String);
      }
    }

    /// <summary>
    /// For making sure the drag enter isn't on itself and has the appropriate data.
    /// </summary>
    private void TreeDragEnter(object sender, DragEventArgs e)
    {
      //check that the sender is the leftpanel
      if (!e.Data.GetDataPresent("AdditionalDisplaysDrag") || sender == e.Source)
      {
        e.Effects = DragDropEffects.None;
      }
    }

    private void AppDoubleClick(object sender, MouseButtonEventArgs e)
    {
      // Reacts only to the second click of a double click, and never while a script is running.
      if (this._appVM.IsScriptRunning || e.ClickCount != 2)
      {
        return;
      }

      Component app = null;
      FrameworkElement listBoxItem;
      if ((listBoxItem = (sender as FrameworkElement)) != null)
      {
        app = listBoxItem.DataContext as Component;
      }
      if (app == null)
      {
        return;
      }

      // Posted rather than run inline so the launch happens after the click handling finishes.
      this.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
      {
        _appVM.LaunchComponentAsyncCommand.Execute(app);
      }));
    }
  }
}
