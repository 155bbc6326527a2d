/*
 * Share button control whose code-behind only loads its markup content.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Controls {
	using System.Windows;
	using System.Windows.Controls;

	using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;

	public partial class ShareButton : UserControl {
		public ShareButton() {
			InitializeComponent();
		}
	}
}
