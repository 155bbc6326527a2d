namespace BelreVo.TaskPane.Panes.OutlookMain.Controls {
	using System.Windows.Controls;

	using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;

	/// <summary>
	/// Main Entity Display and Report SidePane form for Meetings
	/// </summary>
	public partial class MeetingControl {
		/// <summary>
		/// DataContext is set before InitializeComponent so the XAML bindings resolve on first
		/// load.
		/// </summary>
		internal MeetingControl(MeetingControlViewModel viewModel) {
			DataContext = viewModel;
			InitializeComponent();
		}
	}
}
