/*
 * Hides or shows every OptionalGridViewColumn in the view by setting its Display flag, leaving
 * other columns untouched.
 */
using System.Windows.Controls;

namespace RMSContribution.Controls
{
	public class CustomGridView : GridView
	{
		public void HideOptionalColumns()
		{
			foreach (GridViewColumn column in Columns)
			{
				if (column is OptionalGridViewColumn)
				{
					((OptionalGridViewColumn) column).Display = false;
				}
			}
		}

		public void ShowOptionalColumns()
		{
			foreach (GridViewColumn column in Columns)
			{
				if (column is OptionalGridViewColumn)
				{
					((OptionalGridViewColumn)column).Display = true;
				}
			}
		}
	}
}
