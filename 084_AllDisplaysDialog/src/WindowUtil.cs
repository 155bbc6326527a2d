/*
 * Exposes the user32 focus and foreground calls and centers a WPF window over a user control.
 */
using System;

namespace AllDisplaysDialog
{
	using System;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Interop;

	public static class WindowUtil
	{
		[System.Runtime.InteropServices.DllImport("user32.dll")]
		public static extern IntPtr SetFocus(IntPtr hWnd);

		[System.Runtime.InteropServices.DllImport("user32.dll")]
		public static extern IntPtr SetForegroundWindow(IntPtr hWnd);

		public static void CenterWindow(UserControl parent, Window child)
		{
			PresentationSource source = PresentationSource.FromVisual(parent);
			// PointToScreen returns device pixels, and TransformFromDevice converts them to the
			// device-independent units that Window.Left and Top use.
			Point pointParentBegin = source.CompositionTarget.TransformFromDevice.Transform(parent.PointToScreen(new Point(0, 0)));
			Point pointParentEnd = source.CompositionTarget.TransformFromDevice.Transform(parent.PointToScreen(new Point(parent.ActualWidth, parent.ActualHeight)));
			double parentLeft = pointParentBegin.X;
			double parentWidth = pointParentEnd.X - pointParentBegin.X;
			double parentTop = pointParentBegin.Y;
			double parentHeight = pointParentEnd.Y - pointParentBegin.Y;

			child.WindowStartupLocation = WindowStartupLocation.Manual;
			// For example, a parent at x=100 and 400 wide with a child 200 wide gives Left 200;
			// ActualWidth is 0 until the child has been laid out.
			child.Left = parentLeft + (parentWidth - child.ActualWidth) / 2;
			child.Top = parentTop + (parentHeight - child.ActualHeight) / 2;
		}
	}
}
