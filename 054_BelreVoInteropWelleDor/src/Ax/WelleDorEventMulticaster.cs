using System;
using System.Runtime.InteropServices;
namespace BelreVo.Interop.WelleDor.Ax
{
	/// <summary>
	/// This EventMulticaster is specific for WelleDor. It hooks into the
	/// Event machinery of the activeX control to capture and relay events
	/// to .NET clients. This code is parsed and created by AxImp.exe,
	/// which is part of the .NET SDK. It is usually created at design time 
	/// by Visual Studio, but we can also generate this code using AxImp.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	public class WelleDorEventMulticaster : _DWelleDorEvents
	{
		private WelleDor parent;
		public WelleDorEventMulticaster(WelleDor parent)
		{
			// Every relay goes through this reference, so it must be set before the control fires
			// any event.
			this.parent = parent;
		}
		/// <summary>
		/// Each callback wraps the control's arguments in an event object and raises it on the
		/// parent, with the parent as sender.
		/// </summary>
		public virtual void ChartEvent(string eventName, int x, int y, object data)
		{
			_DWelleDorEvents_ChartEventEvent evt = new _DWelleDorEvents_ChartEventEvent(eventName, x, y, data);
			parent.RaiseOnChartEvent(parent, evt);
		}
		public virtual void Click()
		{
			System.EventArgs evt = new System.EventArgs();
			parent.RaiseOnClickEvent(parent, evt);
		}
		public virtual void DblClick()
		{
			System.EventArgs evt = new System.EventArgs();
			parent.RaiseOnDblClick(parent, evt);
		}
		public virtual void KeyDown(ref short keyCode, short shift)
		{
			_DWelleDorEvents_KeyDownEvent evt = new _DWelleDorEvents_KeyDownEvent(keyCode, shift);
			parent.RaiseOnKeyDownEvent(parent, evt);
			// The handler may change the key code on the event object, and copying it back through
			// the ref parameter passes that change to the control; dropping this line would make
			// handler edits be ignored.
			keyCode = evt.keyCode;
		}
		public virtual void KeyPress(ref short keyAscii)
		{
			_DWelleDorEvents_KeyPressEvent evt = new _DWelleDorEvents_KeyPressEvent(keyAscii);
			parent.RaiseOnKeyPressEvent(parent, evt);
			// Copied back so a handler can replace or suppress the typed character before the
			// control sees it.
			keyAscii = evt.keyAscii;
		}
		public virtual void KeyUp(ref short keyCode, short shift)
		{
			_DWelleDorEvents_KeyUpEvent evt = new _DWelleDorEvents_KeyUpEvent(keyCode, shift);
			parent.RaiseOnKeyUpEvent(parent, evt);
			// Same write-back as KeyDown, so a handler's change to the key code reaches the
			// control.
			keyCode = evt.keyCode;
		}
		public virtual void MouseDown(short button, short shift, int x, int y)
		{
			_DWelleDorEvents_MouseDownEvent evt = new _DWelleDorEvents_MouseDownEvent(button, shift, x, y);
			parent.RaiseOnMouseDownEvent(parent, evt);
		}
		public virtual void MouseUp(short button, short shift, int x, int y)
		{
			_DWelleDorEvents_MouseUpEvent evt = new _DWelleDorEvents_MouseUpEvent(button, shift, x, y);
			parent.RaiseOnMouseUpEvent(parent, evt);
		}
	}
}
