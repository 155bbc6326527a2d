/*
 * Hosts the sidebar settings dialog. The constructor builds a view model, fills its data-NA combo
 * items and binds it as the DataContext. Activation stores the window's native handle in a shared
 * global, and closing resets that global to zero. Setup and handle errors are logged rather than
 * thrown.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Manager.ViewModel;
using System;
using System.Windows;
using System.Windows.Interop;

namespace BelreVo.TaskPane.Manager.Controls
{
	public partial class WordPowerPointSidebarSettingsDialog : ModalDialog
	{
		public WordPowerPointSidebarSettingsDialog()
		{
			try
			{
				InitializeComponent();
				var vm = new SidebarSettingsDialogViewModel();
				vm.UpdateDataNAComboItems(true);
				DataContext = vm;
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		/// <summary>
		/// The as-cast skips disposal when the DataContext is missing or of another type; the view
		/// model is disposed before the window closes.
		/// </summary>
		private void CloseDialog(object sender, RoutedEventArgs e)
		{
			(DataContext as SidebarSettingsDialogViewModel)?.Dispose();
			Close();
		}

		protected override void OnActivated(EventArgs e)
		{
			try
			{
				Globals.SidebarSettingsDialogHandle = new WindowInteropHelper(this).Handle;
				base.OnActivated(e);
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		protected override void OnClosed(EventArgs e)
		{
			try
			{
				Globals.SidebarSettingsDialogHandle = IntPtr.Zero;
				base.OnClosed(e);
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
	}
}
