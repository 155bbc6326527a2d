using System;

namespace BelreVo.TaskPane.DockingContainer
{
	/// <summary>
	/// Event for docking position changes
	/// </summary>
	/// <param name="sender">Event sender</param>
	/// <param name="e">The event args</param>
	public delegate void DockPositionChangedEventHandler(object sender, EventArgs e);
}
