/*
 * Hosts the script builder around an ApplicationViewModel: the constructor routes the view model's
 * confirmation and error callbacks to message boxes, makes it the DataContext, and subscribes to
 * command-invalidation messages before the XAML loads. The view model can then ask the user
 * questions and report errors without touching WPF itself.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ScriptBuilder
{
  using System;

  /// <summary>
  ///   Interaction logic for ScriptBuilderControl.xaml
  /// </summary>
  public partial class ScriptBuilderControl : UserControl
  {
    private ScriptBuilderControl()
    {
    }

    public ScriptBuilderControl(ApplicationViewModel appVM)
    {
      ApplicationViewModel vm = appVM;
      vm.ConfirmationHandler += new DialogHandler(this.ConfirmationDialog);
      vm.ShowError += new ErrorHandler(this.ShowErrorMessageBox);
      this.DataContext = vm;

      Messenger.Default.Register<ApplicationViewModel.InvalidateCommandsMessage>(this, delegate (ApplicationViewModel.InvalidateCommandsMessage m) {
        // Posting to the control's dispatcher makes WPF re-query every command's CanExecute on the
        // UI thread, whatever thread sent the message.
        this.Dispatcher.BeginInvoke((Action)(CommandManager.InvalidateRequerySuggested));
      });

      InitializeComponent();
    }

    public void ShowErrorMessageBox(string message, string caption)
    {
      if (string.IsNullOrEmpty(caption))
      {
        MessageBox.Show(message);
      }
      else
      {
        MessageBox.Show(message, caption);
      }
    }

    public ConfirmationResponse ConfirmationDialog(string prompt, string caption)
    {
      // Cancel maps to CANCEL and Yes to YES; any other result, such as No, gives NO.
      MessageBoxResult result = MessageBox.Show(prompt, caption, MessageBoxButton.YesNoCancel);
      if (result == MessageBoxResult.Cancel)
      {
        return ConfirmationResponse.CANCEL;
      }
      if (result != MessageBoxResult.Yes)
      {
        return ConfirmationResponse.NO;
      }
      return ConfirmationResponse.YES;
    }
  }
}
