using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using EvtaTra.Utilities;
using BelreVo.Platform.Presentation;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Controls
{
	public class SettingsWindow : ConfirmationDialogWindow, INotifyPropertyChanged, IComponentConnector
	{
		private readonly SettingsWindowViewModel _viewModel;

		private const string AdjustmentSettingWarning = "The adjustment you entered is not valid.  The only adjustments currently allowed consist of a basic operator ('+', '-', '*' or '/') followed by a numeric value.  Please try again..";

		internal Button BtnOk;

		internal Button BtnCancel;

		internal CheckBox ExportContextLinks;

		internal CheckBox ExportContextLinksWithPageInfo;

		internal TextBox TxtFormulaAdjustment;

		private bool _contentLoaded;

		public SettingsWindow(Window owner)
		{
			InitializeComponent();
			_viewModel = new SettingsWindowViewModel();
			base.DataContext = _viewModel;
			base.WindowStartupLocation = WindowStartupLocation.CenterOwner;
			base.Owner = owner;
		}

		private void OnOkClick(object sender, EventArgs e)
		{
			bool close = true;
			try
			{
				Button button = sender as Button;
				if (button != null && button.IsDefault)
				{
					button.Focus();
				}
				if (!_viewModel.IsValidAdjustment())
				{
					System.Windows.Forms.MessageBox.Show("The adjustment you entered is not valid.  The only adjustments currently allowed consist of a basic operator ('+', '-', '*' or '/') followed by a numeric value.  Please try again..", "BelreVo");
					close = false;
					return;
				}
				UsageLogger.Log(SdmUsageEvent.SettingsChanged);
				_viewModel.WriteToSettingStorage();
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
			finally
			{
				if (close)
				{
					Close();
				}
			}
		}

		private void OnCancelClick(object sender, EventArgs e)
		{
			try
			{
				UsageLogger.Log(SdmUsageEvent.SettingsCanceled);
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
			finally
			{
				Close();
			}
		}

		public event PropertyChangedEventHandler PropertyChanged;

		public void OnPropertyChanged(string propertyName)
		{
			PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
			if (propertyChanged != null)
			{
				propertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}

		private void FavoritesListBoxKeyDown(object sender, KeyEventArgs e)
		{
			if (e.Key == Key.Return)
			{
				e.Handled = true;
			}
		}

		private void ExportContextLinks_OnUnchecked(object sender, RoutedEventArgs e)
		{
			ExportContextLinksWithPageInfo.IsChecked = false;
		}

		private void ExportContextLinksWithPageInfo_OnChecked(object sender, RoutedEventArgs e)
		{
			ExportContextLinks.IsChecked = true;
		}

		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		public void InitializeComponent()
		{
			if (!_contentLoaded)
			{
				_contentLoaded = true;
				Uri resourceLocator = new Uri("/LanveNix;component/wpf/controls/settingswindow.xaml", UriKind.Relative);
				Application.LoadComponent(this, resourceLocator);
			}
		}

		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		internal Delegate _CreateDelegate(Type delegateType, string handler)
		{
			return Delegate.CreateDelegate(delegateType, this, handler);
		}

		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DebuggerNonUserCode]
		void IComponentConnector.Connect(int connectionId, object target)
		{
			switch (connectionId)
			{
			case 1:
				((CommandBinding)target).Executed += (OnCancelClick);
				break;
			case 2:
				BtnOk = (Button)target;
				BtnOk.Click += (OnOkClick);
				break;
			case 3:
				BtnCancel = (Button)target;
				BtnCancel.Click += (OnCancelClick);
				break;
			case 4:
				ExportContextLinks = (CheckBox)target;
				ExportContextLinks.Unchecked += (ExportContextLinks_OnUnchecked);
				break;
			case 5:
				ExportContextLinksWithPageInfo = (CheckBox)target;
				ExportContextLinksWithPageInfo.Checked += (ExportContextLinksWithPageInfo_OnChecked);
				break;
			case 6:
				((ListBox)target).KeyDown += (FavoritesListBoxKeyDown);
				break;
			case 7:
				TxtFormulaAdjustment = (TextBox)target;
				break;
			default:
				_contentLoaded = true;
				break;
			}
		}
	}
}
