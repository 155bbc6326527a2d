/*
 * Hosts the troubleshooting pane, with its ID and display name taken from shared constants. The
 * view model is built on the first selection of the pane, not in the constructor, and is disposed
 * together with the control.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;
using System;

namespace BelreVo.TaskPane.Panes.Troubleshooting
{
	/// <summary>
	/// Interaction logic for TroubleshootingControl.xaml
	/// </summary>
	public partial class TroubleControl : HostableControl
	{
		#region constructor and class members

		public TroubleControl()
		{
			InitializeComponent();
		}
		#endregion

		#region HostableControl Implementation

		public override string ID
		{
			get
			{
				return Globals.Constants.TabIdTroubleshooting;
			}
		}

		public override string DisplayName
		{
			get
			{
				return Globals.Constants.TabDisplayNameTroubleshooting;
			}
		}

		public override void OnPaneFirstSelected()
		{
			base.OnPaneFirstSelected();
			try
			{
				// If construction throws, the error is logged and the pane is left without a
				// DataContext.
				TroubleControlViewModel viewModel = new TroubleControlViewModel();
				this.DataContext = viewModel;
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}

		#endregion

		#region Dispose members
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing)
				{
					// get rid of the ViewModel
					TroubleControlViewModel viewModel = this.DataContext as TroubleControlViewModel;
					// The DataContext may be null or of another type, so the cast and the
					// null-conditional call skip disposal in those cases.
					viewModel?.Dispose();
				}
				base.Dispose(disposing);
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}
		#endregion
	}
}
