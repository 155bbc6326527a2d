/*
 * Immutable argument that carries the integer status of a finished page load.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Interfaces {
	public class OnPageLoadEndedArgs {
		public int Status { get; }

		public OnPageLoadEndedArgs(int status) {
			this.Status = status;
		}
	}
}
