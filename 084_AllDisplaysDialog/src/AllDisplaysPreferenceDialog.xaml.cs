/*
 * Edits one boolean option held by the dialog control: the checkbox is filled from the control
 * when the window loads and is written back only on OK, while Cancel closes without changing it.
 */
using System.Windows;

namespace AllDisplaysDialog
{
	/// <summary>
	/// Interaction logic for AllDisplaysPreferenceDialog.xaml
	/// </summary>
	public partial class AllDisplaysPreferenceDialog : Window
	{
		private AllDisplaysDialogControl AllDisplaysDialog { get; set; }

		public AllDisplaysPreferenceDialog(AllDisplaysDialogControl control)
		{
			this.InitializeComponent();
			this.AllDisplaysDialog = control;
		}

		private void OnLoaded(object sender, RoutedEventArgs e)
		{
			displayOutsideCheckBox.IsChecked = AllDisplaysDialog.OpenDisplaysOutsideBelrevo;
		}

		private void OnOK(object sender, RoutedEventArgs e)
		{
			// GetValueOrDefault turns an indeterminate (null) checkbox state into false.
			AllDisplaysDialog.OpenDisplaysOutsideBelrevo = displayOutsideCheckBox.IsChecked.GetValueOrDefault();
			Close();
		}

		private void OnCancel(object sender, RoutedEventArgs e)
		{
			Close();
		}

		private void OnHelp(object sender, RoutedEventArgs e)
		{
		}
	}

}
