/*
 * Confirmation box that shows a chart list's display name. OK and Cancel set DialogResult to true
 * and false, and PromptAgain reports the inverse of the warn check box.
 */
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs
{
	public partial class PromptToDeleteChartlistMessageBox
	{
		public PromptToDeleteChartlistMessageBox(FilePathInfo path)
		{
			this.InitializeComponent();
            this.ChartlistName.Text = path.GetDisplayString();
		}

		public bool PromptAgain
		{
			get
			{
                // Unchecked gives true, checked gives false, and an indeterminate (null) state
                // gives false, because the negation keeps null and ?? turns it into false.
                return !PrompToWarn.IsChecked ?? default(bool);
            }
		}

		private void Ok_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			this.DialogResult = true;
		}

		private void Cancel_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			this.DialogResult = false;
		}
	}
}
