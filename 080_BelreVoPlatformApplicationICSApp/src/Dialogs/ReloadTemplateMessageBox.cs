/*
 * Three-way prompt about a cached template that shows a formatted message with the template name.
 * ReturnValue records which button was pressed. DialogResult is true for both reload and continue
 * editing, so callers must read ReturnValue to tell those apart.
 */
using BelreVo.Platform.Application.ICS.IO;
using System.Windows;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs
{
	public partial class ReloadTemplateMessageBox
	{
		public enum PromptReloadState
		{
			CANCEL = 0,
			RELOAD = 1,
			CONTINUE_EDIT = 2,
		}

		/// <summary>
		/// Stays CANCEL, the zero value, if the window closes without any button being pressed.
		/// </summary>
		public PromptReloadState ReturnValue
		{
			get;
			private set;
		}

		public ReloadTemplateMessageBox(FilePathInfo templateName)
		{
			this.InitializeComponent();

			this.Description.Text = string.Format(IcsApplicationStrings.ReloadCachedDocumentMessageFormat, templateName.ToString());
		}

		/// <summary>
		/// This button maps to CONTINUE_EDIT.
		/// </summary>
		private void Open_Click(object sender, RoutedEventArgs e)
		{
			this.ReturnValue = PromptReloadState.CONTINUE_EDIT;
			this.DialogResult = true;
		}

		private void Reload_Click(object sender, RoutedEventArgs e)
		{
			this.ReturnValue = PromptReloadState.RELOAD;
			this.DialogResult = true;
		}

		private void Cancel_Click(object sender, RoutedEventArgs e)
		{
			this.ReturnValue = PromptReloadState.CANCEL;
			this.DialogResult = false;
		}
	}
}
