/*
 * Copies the settings dialog's view model into the stored sidebar settings. Execute writes the
 * highlight color, passes the drag-and-drop choice to the core view, shows a notice if the
 * language changed, and then maps each combo box's selected index to its enum or bool setting. The
 * language is written last, so the notice compares the new choice against the old stored value.
 * Any exception is logged, and every write after it is skipped.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Manager.Controls;
using System;
using System.Globalization;
using System.Resources;
using System.Windows.Input;

namespace BelreVo.TaskPane.Manager.ViewModel
{
	/// <summary>
	/// Command that saves the values of the sidebar settings dialog.
	/// </summary>
	public class SaveSidebarSettingDialogCommand : ICommand
	{
		#region Global Variable
		private readonly SidebarSettingsDialogViewModel _context;
		#endregion

		#region SaveSidebarSettingDialogCommand
		/// <summary>
		/// Initializes a new instance of SaveSidebarSettingDialogCommand
		/// </summary>
		/// <param name="vm"></param>
		public SaveSidebarSettingDialogCommand(SidebarSettingsDialogViewModel vm)
		{
			_context = vm;
		}
		#endregion

		#region CanExecute
		/// <summary>
		/// Determines whether the command can execute.
		/// </summary>
		/// <param name="parameter">Request parameter</param>
		/// <returns>Always true</returns>
		public bool CanExecute(object parameter)
		{
			return true;
		}
		#endregion

		#region DisplayClosingMessage
		private void DisplayClosingMessage()
		{
			// The combo index is cast straight to LanguageType, so the combo items must follow the
			// enum's order.
			var selectedLanguage = (LanguageType)_context.Language.SelectedComboBoxIndex;
			if (SidebarSettings.LanguageSetting.Value != selectedLanguage)
			{
				var rm =
					new ResourceManager("BelreVo.TaskPane.Manager.Properties.Resources",
						System.Reflection.Assembly.GetExecutingAssembly());
				// The message is looked up in the culture named by the enum value, so it appears
				// in the new language. A name that is not a valid culture makes the constructor
				// throw, and Execute's catch then skips the remaining settings.
				var text = rm.GetString("LanguageChangedMsg", new CultureInfo(selectedLanguage.ToString()));
				FdsMessageBox.Show(text);
			}
		}
		#endregion

		#region Execute
		/// <summary>
		/// Saves the dialog values to the sidebar settings.
		/// </summary>
		/// <param name="parameter">Request parameter (unused)</param>
		public void Execute(object parameter)
		{
			try
			{
				PowerPointSidebarSettings.SelectorHighlightColor.Value = _context.FocusColor.ColorAsInt;
				CoreView.ToggleAllowDragAndDropTabs(_context.AllowDragAndDropTabs);
				DisplayClosingMessage();
				SidebarSettings.Mode.Value = (ModeType)_context.Mode.SelectedComboBoxIndex;
				SidebarSettings.DataNA.Value = (DataNAType)_context.DataNA.SelectedComboBoxIndex;
				
				// The custom string is stored only when customizing is on; otherwise the earlier
				// custom string is left in settings.
				if (_context.IsDataNACustomized)
				{
					SidebarSettings.DataNACustomString.Value = _context.DataNACustomString;
				}

				SidebarSettings.DataPreview.Value = (DataPreviewType)_context.DataPreview.SelectedComboBoxIndex;
				SidebarSettings.PowerPointDataPreview.Value =
					(PowerPointDataPreviewType)_context.PowerPointDataPreview.SelectedComboBoxIndex;
				SidebarSettings.DateFormat.Value = (DateFormatType)_context.DateFormat.SelectedComboBoxIndex;
				// Index 0 stores true, and any other index stores false.
				SidebarSettings.DecimalFormat.Value = (_context.DecimalFormat.SelectedComboBoxIndex == 0);
				SidebarSettings.ListSyntaxView.Value = (ListViewType)_context.ListSyntaxView.SelectedComboBoxIndex;
				SidebarSettings.TopFormulaGroup.Value = (TopFormulaType)_context.TopFormulaGroup.SelectedComboBoxIndex;
				SidebarSettings.LanguageSetting.Value = (LanguageType)_context.Language.SelectedComboBoxIndex;
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}
		#endregion

		#region CanExecuteChanged
		/// <summary>
		/// Gets the can execute changed.
		/// </summary>
		/// <value>The can execute changed.</value>
		public event EventHandler CanExecuteChanged
		{
			// Forwarding to RequerySuggested lets WPF re-query CanExecute on its own, even though
			// CanExecute always returns true.
			add { CommandManager.RequerySuggested += value; }
			remove { CommandManager.RequerySuggested -= value; }
		}
		#endregion
	}
}
