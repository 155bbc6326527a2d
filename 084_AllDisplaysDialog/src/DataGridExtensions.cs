using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace AllDisplaysDialog
{
	/// <summary>
	/// Helpers for moving selection and focus through a DataGrid's rows. Row and cell containers
	/// exist only once generated, so lookups may force layout or scrolling first.
	/// </summary>
	public static class DataGridExtensions
	{
		public static DataGridCell GetSelectedCell(this DataGrid grid)
		{
			return grid.GetCell(grid.SelectedIndex, 0);
		}

		/// <summary>
		/// Depth-first search of the visual tree; returns the first descendant of type T, or null
		/// if there is none.
		/// </summary>
		public static T GetVisualChild<T>(Visual parent) where T : Visual
		{
			T childAsT = null;

			int numVisuals = VisualTreeHelper.GetChildrenCount(parent);
			for (int i = 0; i < numVisuals; i++)
			{
				// Retrieve child visual at specified index value.
				Visual childVisual = VisualTreeHelper.GetChild(parent, i) as Visual;

				childAsT = childVisual as T;

				if (childAsT == null)
				{
					// recursively drill down the tree
					childAsT = DataGridExtensions.GetVisualChild<T>(childVisual);
				}

				if (childAsT != null)
				{
					// found the child
					break;
				}

			}

			return childAsT;
		}

		/// <summary>
		/// Returns null if the row container still can't be generated after scrolling, or if the
		/// index is outside Items.
		/// </summary>
		public static DataGridRow GetRow(this DataGrid grid, int index)
		{
			DataGridRow row = grid.ItemContainerGenerator.ContainerFromIndex(index) as DataGridRow;

			if (row == null && index >= 0 && index < grid.Items.Count)
			{
				// Containers are generated lazily under virtualization, so layout is forced and
				// the row scrolled into view before asking again.
				grid.UpdateLayout();
				grid.ScrollIntoView(grid.Items[index]);
				row = grid.ItemContainerGenerator.ContainerFromIndex(index) as DataGridRow;
			}

			return row;
		}

		public static DataGridCell GetCell(this DataGrid grid, DataGridRow row, int column)
		{
			if (row != null)
			{
				// The cells presenter is missing until the row's template is applied; scrolling
				// the column into view brings it into existence.
				var presenter = DataGridExtensions.GetVisualChild<DataGridCellsPresenter>(row);

				if (presenter == null)
				{
					grid.ScrollIntoView(row, grid.Columns[column]);
					presenter = DataGridExtensions.GetVisualChild<DataGridCellsPresenter>(row);
				}

				return presenter.ItemContainerGenerator.ContainerFromIndex(column) as DataGridCell;
			}
			return null;
		}

		/// <summary>
		/// With no selection the index is -1, and an out-of-range index makes the row lookup return
		/// null, so the cell is null too.
		/// </summary>
		private static DataGridCell GetCell(this DataGrid grid, int row, int column)
		{
			DataGridRow rowContainer = grid.GetRow(row);
			return grid.GetCell(rowContainer, column);
		}

		/// <summary>
		/// At the last row the selection stays put. The returned value is the index after the call,
		/// so callers can tell whether it moved.
		/// </summary>
		public static int SelectNextRow(this DataGrid grid)
		{
			int currentIndex = grid.SelectedIndex + 1;
			if (currentIndex < grid.Items.Count)
			{
				grid.SelectedIndex = currentIndex;
				grid.ScrollIntoView(grid.Items[currentIndex]);
			}

			return grid.SelectedIndex;
		}

		public static int SelectPreviousRow(this DataGrid grid)
		{
			int currentIndex = grid.SelectedIndex - 1;
			if (currentIndex >= 0)
			{
				grid.SelectedIndex = currentIndex;
				grid.ScrollIntoView(grid.Items[currentIndex]);
			}

			return grid.SelectedIndex;
		}

		/// <summary>
		/// Leaves an existing selection alone and does nothing on an empty grid.
		/// </summary>
		public static void SelectFirstIfNoneSelected(this DataGrid grid)
		{
			if (grid.SelectedIndex == -1)
			{
				if (grid.Items.Count > 0)
				{
					grid.SelectedIndex = 0;
				}
			}
		}

		public static void FocusOnSelectedRow(this DataGrid grid)
		{
			DataGridCell cell = grid.GetSelectedCell();
			if (cell != null)
			{
				cell.Focus();
			}
		}

		public static void ScrollToTop(this DataGrid grid)
		{
			ScrollViewer viewer = DataGridExtensions.GetVisualChild<ScrollViewer>(grid);
			if (viewer != null)
			{
				viewer.ScrollToTop();
			}
		}

		/// <summary>
		/// DependencyObject overload used for the recursive calls, since GetChild's result is cast
		/// with 'as' and may be null.
		/// </summary>
		private static T GetVisualChild<T>(DependencyObject parent) where T : Visual
		{
			T childAsT = null;

			int numVisuals = VisualTreeHelper.GetChildrenCount(parent);
			for (int i = 0; i < numVisuals; i++)
			{
				// Retrieve child visual at specified index value.
				Visual childVisual = VisualTreeHelper.GetChild(parent, i) as Visual;

				childAsT = childVisual as T;

				if (childAsT == null)
				{
					// recursively drill down the tree
					childAsT = DataGridExtensions.GetVisualChild<T>(childVisual);
				}

				if (childAsT != null)
				{
					// found the child
					break;
				}
			}

			return childAsT;
		}
	}
}
