using System;

namespace BelreVo.Utilities.Office.Outlook
{
	/// <summary>
	/// Event data that carries the window handle of an inspector that was activated.
	/// </summary>
	public class OutlookInspectorActivatedArgs : EventArgs
	{
		/// <summary>
		/// Get the inspector
		/// </summary>
		public IntPtr InspectorHandle { get; private set; }

		/// <summary>
		/// The OutlookInspectorActivatedArgs constructor
		/// </summary>
		/// <param name="handle">The inspector window handle</param>
		public OutlookInspectorActivatedArgs(IntPtr handle)
		{
			InspectorHandle = handle;
		}
	}
}
