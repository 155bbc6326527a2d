/*
 * Window code-behind that lets the user drag the window by pressing the left mouse button.
 */
using System.Windows.Input;

namespace BelreVo.Utilities.ProgressMeter
{
	public partial class TitleProgressMeter
	{
		public TitleProgressMeter()
		{
			InitializeComponent();
		}

		protected void DragOnMouseDown(object sender, MouseButtonEventArgs e)
		{
			if (e.ChangedButton == MouseButton.Left)
			{
				DragMove();
			}
		}
	}
}
