/*
 * Delegate signatures for script-finished, status-changed and title-changed notifications.
 */
namespace ScriptBuilder
{
	public delegate void ScriptFinishedHandler();
	public delegate void StatusChangedHandler();
	/// <summary>
	/// Callers may omit isDefault, which then passes false.
	/// </summary>
	public delegate void TitleChangedHandler(string newTitle, bool isDefault = false);
}
