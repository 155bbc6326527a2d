/*
 * Refreshes the instruction list each time an InstructionMessage arrives. The refresh is posted to
 * the control's dispatcher, so a message sent from another thread still updates the ListBox on the
 * UI thread.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using GalaSoft.MvvmLight.Messaging;

namespace ScriptBuilder.Views
{
  /// <summary>
  /// Interaction logic for InstructionsView.xaml
  /// </summary>
  public partial class InstructionsView : UserControl
  {
    public InstructionsView()
    {
      this.InitializeComponent();
    }

    private void InstructionsView_OnLoaded(object sender, RoutedEventArgs e)
    {
      
      Messenger.Default.Register<ApplicationViewModel.InstructionMessage>(this, delegate (ApplicationViewModel.InstructionMessage m) {
        this.Dispatcher.BeginInvoke((Action)(() =>
        {
          InstructionsListBox.Items.Refresh();
        }), new object[0]);
      });
    }
  }
}
