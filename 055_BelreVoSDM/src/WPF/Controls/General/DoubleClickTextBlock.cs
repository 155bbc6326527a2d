/*
 * Runs DoubleClickCommand when the text block is double-clicked.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.Controls.General;

public class DoubleClickTextBlock : TextBlock
{
	public static readonly DependencyProperty DoubleClickCommandProperty = DependencyProperty.Register("DoubleClickCommand", typeof(ICommand), typeof(DoubleClickTextBlock), new PropertyMetadata(null));

	public ICommand DoubleClickCommand
	{
		get
		{
			return (ICommand)GetValue(DoubleClickCommandProperty);
		}
		set
		{
			SetValue(DoubleClickCommandProperty, value);
		}
	}

	public DoubleClickTextBlock()
	{
		base.PreviewMouseDown += OnPreviewMouseDown;
	}

	private void OnPreviewMouseDown(object sender, MouseButtonEventArgs e)
	{
		// Fires only when ClickCount is exactly 2, so a triple press does not run it a second
		// time. Any mouse button counts. CanExecute is not checked, and the parameter is always
		// null.
		if (e.ClickCount == 2 && DoubleClickCommand != null)
		{
			DoubleClickCommand.Execute(null);
		}
	}
}
