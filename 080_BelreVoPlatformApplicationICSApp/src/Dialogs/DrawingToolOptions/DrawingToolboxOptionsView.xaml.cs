/*
 * Code-behind for a WPF user control; its constructor only loads the content defined in XAML.
 */
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
	/// <summary>
	/// Interaction logic for DrawingToolboxOptionsView.xaml
	/// </summary>
	public partial class DrawingToolboxOptionsView: UserControl
	{
		public DrawingToolboxOptionsView()
		{
			InitializeComponent();
		}		
	}
}
