/*
 * Builds its whole layout in code: two labelled text boxes, an OK button that parses both boxes
 * and closes, and a Cancel button. Callers read Rows and Columns after the window closes, because
 * the OK handler stores the numbers there.
 */
using System.Windows;
using System.Windows.Controls;

namespace RMSContribution
{
	/// <summary>
	/// Asks how many rows and columns the table to insert has; both stay 0 when cancelled or not
	/// numbers.
	/// </summary>
	public class InsertTableDialog : Window
	{
		/// <summary>
		/// Both boxes start at 2, so pressing OK at once gives a 2 by 2 table.
		/// </summary>
		private readonly TextBox rowsBox = new TextBox { Text = "2", Width = 60, Margin = new Thickness(4) };
		private readonly TextBox columnsBox = new TextBox { Text = "2", Width = 60, Margin = new Thickness(4) };

		public int Rows { get; private set; }

		public int Columns { get; private set; }

		public InsertTableDialog()
		{
			Title = "Insert Table";
			SizeToContent = SizeToContent.WidthAndHeight;
			ResizeMode = ResizeMode.NoResize;
			WindowStartupLocation = WindowStartupLocation.CenterOwner;

			Button ok = new Button { Content = "OK", IsDefault = true, Width = 70, Margin = new Thickness(4) };
			ok.Click += delegate
			{
				int rows, columns;
				// Both boxes must parse before either is stored; rows "3" with columns "x" stores
				// neither. Negative numbers parse and are stored.
				if (int.TryParse(rowsBox.Text, out rows) && int.TryParse(columnsBox.Text, out columns))
				{
					Rows = rows;
					Columns = columns;
				}
				// DialogResult is never set here, so the ShowDialog result cannot tell OK from
				// Cancel; Rows and Columns are the only answer.
				Close();
			};
			// IsCancel lets Esc close the window as well, without touching Rows or Columns.
			Button cancel = new Button { Content = "Cancel", IsCancel = true, Width = 70, Margin = new Thickness(4) };

			StackPanel panel = new StackPanel { Margin = new Thickness(8) };
			panel.Children.Add(Row("Rows:", rowsBox));
			panel.Children.Add(Row("Columns:", columnsBox));
			StackPanel buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
			buttons.Children.Add(ok);
			buttons.Children.Add(cancel);
			panel.Children.Add(buttons);
			Content = panel;
		}

		/// <summary>
		/// Each label has a fixed width of 70, so the two text boxes line up.
		/// </summary>
		private static StackPanel Row(string label, TextBox box)
		{
			StackPanel row = new StackPanel { Orientation = Orientation.Horizontal };
			row.Children.Add(new Label { Content = label, Width = 70 });
			row.Children.Add(box);
			return row;
		}
	}
}
