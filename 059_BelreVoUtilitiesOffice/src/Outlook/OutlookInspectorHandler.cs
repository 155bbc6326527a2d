/*
 * Wraps one Outlook inspector and turns its Activate and Close COM events into .NET events. The
 * constructor subscribes to the inspector's event interface, and Dispose unsubscribes from it. A
 * flags field records which events have already fired, so each one is forwarded at most once per
 * instance. On close, SubjectClose is raised first, then Closed with the stored window handle.
 */
using System;

namespace BelreVo.Utilities.Office.Outlook {
	using Outlook = Microsoft.Office.Interop.Outlook;

	internal class OutlookInspectorHandler : IDisposable {

		public event OutlookInspectorClosedEventHandler Closed;
		public event EventHandler<EventArgs> SubjectActivated;
		public event EventHandler<EventArgs> SubjectClose;

		internal Outlook.Inspector Inspector { get; private set; }

		internal IntPtr Handle { get; private set; }

		internal OutlookObjKey ObjKey { get; private set; }

		internal OutlookInspectorHandler(IntPtr handle, Outlook.Inspector inspector, OutlookObjKey objKey)
		{
			this.Handle = handle;
			this.Inspector = inspector;
			this.ObjKey = objKey;

			// The cast yields null if the inspector lacks this event interface; then no handlers
			// are attached and no events are ever raised.
			var events = inspector as Outlook.InspectorEvents_10_Event;
			if (events != null)
			{
				events.Activate += this.Inspector_Activate;
				events.Close += this.Inspector_Close;
			}
		}

		public void Dispose()
		{
			// Detaches through the same interface cast used when subscribing, so the exact
			// handlers added earlier are removed.
			var events = this.Inspector as Outlook.InspectorEvents_10_Event;
			if (events != null)
			{
				events.Activate -= this.Inspector_Activate;
				events.Close -= this.Inspector_Close;
			}

			this.Inspector = null;
		}

		private void OnSubjectActivated(object sender, EventArgs args)
		{
			if (this.SubjectActivated != null)
			{
				this.SubjectActivated(sender, args);
			}
		}

		private void OnSubjectClose(object sender, EventArgs args)
		{
			if (this.SubjectClose != null)
			{
				this.SubjectClose(sender, args);
			}
		}

		#region Tracking boilerplate

		[Flags]
		private enum EventFired
		{
			Activation = 0x1,
			Close = 0x2,
		};

		/// <summary>
		/// Flags are set but never cleared, so a second Activate or Close on the same handler is
		/// ignored.
		/// </summary>
		private EventFired _eventFired = 0;
		#endregion

		#region event marshalling functions

		internal void Inspector_Activate() 
		{
			// several events can fire in a short period of time, we want to only proceed if the event hasn't been raised
			if (_eventFired.HasFlag(EventFired.Activation) == true)
				return;

			_eventFired |= EventFired.Activation;
			this.OnSubjectActivated(this, EventArgs.Empty);

			return;
		}

		internal void Inspector_Close() 
		{
			// several events can fire in a short period of time, we want to only proceed if the event hasn't been raised
			if (_eventFired.HasFlag(EventFired.Close) == true)
				return;

			_eventFired |= EventFired.Close;
			this.OnSubjectClose(this, EventArgs.Empty);

			// Closed receives only the window handle, after SubjectClose subscribers have already
			// run.
			if (this.Closed != null)
				this.Closed(this.Handle);

			return;
		}
		#endregion
	}
}
