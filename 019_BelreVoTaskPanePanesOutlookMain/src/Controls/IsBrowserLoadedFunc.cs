/*
 * Callback that reports whether a browser has loaded, checked again on every call.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Controls {
	public delegate bool IsBrowserLoadedFunc();
}
