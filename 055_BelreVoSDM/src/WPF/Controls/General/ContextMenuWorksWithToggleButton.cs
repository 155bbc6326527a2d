/*
 * Marks as handled the left mouse-down that closes an open menu, so that click stops there instead
 * of travelling on.
 */
namespace BelreVo.SDM.WPF.Controls.General;

public class ContextMenuWorksWithToggleButton : System.Windows.Controls.ContextMenu
{
	protected override void OnPreviewMouseLeftButtonDown(System.Windows.Input.MouseButtonEventArgs e)
	{
		// The open state is read before the base call, because the base handling may close the
		// menu.
		bool isOpen = base.IsOpen;
		base.OnPreviewMouseLeftButtonDown(e);
		if (isOpen && !base.IsOpen)
		{
			e.Handled = true;
		}
	}
}
