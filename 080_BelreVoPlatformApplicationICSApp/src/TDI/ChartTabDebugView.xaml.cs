/*
 * Provides a debug window that drives an IChartTabService taken from its DataContext. Its buttons
 * create, activate, lock or unlock, rename and delete the tab selected in the list.
 */
namespace BelreVo.Platform.Application.ICS.Application.TDI
{
	using System.Windows;
	using System.Windows.Controls;

	public partial class ChartTabDebugView : Window
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ChartTabDebugView"/> class.
		/// </summary>
		public ChartTabDebugView()
		{
			this.InitializeComponent();
		}

		private void OnNewClicked(object sender, RoutedEventArgs e)
		{
			// Each handler does nothing unless the DataContext is an IChartTabService; the other
			// handlers also need a tab selected in _TabList.
			var service = DataContext as IChartTabService;
			if (service != null)
				service.CreateTab();
		}

		private void OnActivateClicked(object sender, RoutedEventArgs e)
		{
			var service = DataContext as IChartTabService;
			var tab = _TabList.SelectedItem as IChartTab;
			if (service != null && tab != null)
				service.Activate(tab);
		}

		private void OnToggleLockClicked(object sender, RoutedEventArgs e)
		{
			var service = DataContext as IChartTabService;
			var tab = _TabList.SelectedItem as IChartTab;
			if (service != null && tab != null)
			{
				// The tab's current IsLocked state decides whether the button unlocks or locks it.
				if (tab.IsLocked)
					service.Unlock(tab);
				else
					service.Lock(tab);
			}
		}

		private void OnRenameClicked(object sender, RoutedEventArgs e)
		{
			var service = DataContext as IChartTabService;
			var tab = _TabList.SelectedItem as IChartTab;
			if (service != null && tab != null)
				service.Rename(tab, _RenameTextBox.Text);
		}

		private void OnCloseClicked(object sender, RoutedEventArgs e)
		{
			var service = DataContext as IChartTabService;
			var tab = _TabList.SelectedItem as IChartTab;
			if (service != null && tab != null)
				service.Delete(tab);
		}
	}
}
