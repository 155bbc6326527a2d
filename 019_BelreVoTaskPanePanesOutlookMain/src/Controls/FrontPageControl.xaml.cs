/*
 * Front-page dock panel whose view model becomes the DataContext before InitializeComponent builds
 * the markup.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Controls {
	using System.Windows.Controls;

	using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;

	/// <summary>
	///  Shows search FRONT PAGE
	/// </summary>
	public partial class FrontPageControl : DockPanel {
		internal FrontPageControl(FrontPageControlViewModel viewModel) {
			DataContext = viewModel;
			InitializeComponent();
		}
	}
}
