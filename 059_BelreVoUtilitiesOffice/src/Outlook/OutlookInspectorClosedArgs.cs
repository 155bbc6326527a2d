using System;

namespace BelreVo.Utilities.Office.Outlook
{
	/// <summary>
	/// Event data that carries the window handle of an inspector that was closed.
	/// </summary>
	public class OutlookInspectorClosedArgs : EventArgs
	{
		/// <summary>
		/// Get the inspector
		/// </summary>
		public IntPtr InspectorHandle { get; private set; }

		/// <summary>
		/// The OutlookInspectorClosedArgs constructor
		/// </summary>
		/// <param name="handle">The inspector window handle</param>
		public OutlookInspectorClosedArgs(IntPtr handle)
		{
			InspectorHandle = handle;
		}
	}
}
