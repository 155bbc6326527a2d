/*
 * Callback that returns a System.Drawing image of window contents.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Controls {
	using System.Drawing;

	public delegate Image FetchWindowContentsImageFunc();
}
