using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using EvtaTra.Utilities.ExtensionMethods;

namespace EvtaTra.UIControls
{
	/// <summary>
	/// A list view whose items are sorted by a column when its header is clicked: by the property
	/// the column names with ColumnSortProperty, else by its DisplayMemberBinding's path. A second
	/// click on the same column reverses the direction.
	/// </summary>
	public class ClickToSortListView : ListView
	{
		public static readonly DependencyProperty ColumnSortPropertyProperty = DependencyProperty.RegisterAttached("ColumnSortProperty", typeof(string), typeof(ClickToSortListView), new PropertyMetadata(null));

		public static string GetColumnSortProperty(DependencyObject column) => (string)column.GetValue(ColumnSortPropertyProperty);

		public static void SetColumnSortProperty(DependencyObject column, string value) => column.SetValue(ColumnSortPropertyProperty, value);

		protected string _currentSortingPropertyName;
		protected ListSortDirection _currentSortingDirection = ListSortDirection.Ascending;

		public ClickToSortListView()
		{
			AddHandler(ButtonBase.ClickEvent, new RoutedEventHandler(OnColumnHeaderClicked));
		}

		/// <summary>
		/// Sorts ascending by the column at that index of the GridView; nothing without one.
		/// </summary>
		public void SortByColumn(int columnIndex)
		{
			GridView gridView = View as GridView;
			if (gridView == null || columnIndex < 0 || columnIndex >= gridView.Columns.Count)
			{
				return;
			}
			_currentSortingPropertyName = GetSortPropertyName(gridView.Columns[columnIndex]);
			_currentSortingDirection = ListSortDirection.Ascending;
			ApplySorting();
		}

		/// <summary>
		/// Sorts the items' view by the current property and direction.
		/// </summary>
		protected virtual void ApplySorting()
		{
			ICollectionView view = ItemsSource != null ? CollectionViewSource.GetDefaultView(ItemsSource) : Items;
			using (view.DeferRefresh())
			{
				view.SortDescriptions.Clear();
				if (!string.IsNullOrEmpty(_currentSortingPropertyName))
				{
					view.SortDescriptions.Add(new SortDescription(_currentSortingPropertyName, _currentSortingDirection));
				}
			}
		}

		private static string GetSortPropertyName(GridViewColumn column)
		{
			string name = GetColumnSortProperty(column);
			return string.IsNullOrEmpty(name) ? column.GetHeadersMemberBinding() : name;
		}

		private void OnColumnHeaderClicked(object sender, RoutedEventArgs e)
		{
			GridViewColumnHeader header = e.OriginalSource as GridViewColumnHeader;
			if (header?.Column == null)
			{
				return;
			}
			string name = GetSortPropertyName(header.Column);
			_currentSortingDirection = name == _currentSortingPropertyName ? _currentSortingDirection.Reverse() : ListSortDirection.Ascending;
			_currentSortingPropertyName = name;
			ApplySorting();
		}
	}
}
