/*
 * Provides a CenterOnOwner attached property that, when true, positions a window during its Loaded
 * event. With no native owner the window is centered on the primary screen. With a minimized owner
 * or ancestor it is centered on the owner's screen. Otherwise it is centered on the owner's native
 * window rectangle and pushed back inside that screen when it would overflow the right or bottom
 * edge. Pixel positions are converted to WPF units through the window's composition target before
 * Top and Left are set.
 */
using System;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Interop;
using System.Windows.Media;
using Point = System.Windows.Point;

namespace BelreVo.Platform.Presentation
{
    public class WindowServices
    { 
        #region CenterOnOwner Property

        public static readonly DependencyProperty CenterOnOwnerProperty =
            DependencyProperty.RegisterAttached(
                "CenterOnOwner",
                typeof(bool),
                typeof(WindowServices),
                new PropertyMetadata(false, OnCenterOnOwnerChanged));

        /// <summary>
        /// Targets that are not windows are ignored; only a change of value reaches here, so the
        /// Loaded handler is added or removed once per change.
        /// </summary>
        private static void OnCenterOnOwnerChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var window = d as Window;

            if (window != null)
            {
                if ((bool)e.NewValue)
                {
                    window.Loaded += CenterOnOwner;
                }
                else
                {
                    window.Loaded -= CenterOnOwner;
                }
            }
        }

        public static void SetCenterOnOwner(Window element, bool value)
        {
            element.SetValue(CenterOnOwnerProperty, value);
        }

        public static bool GetCenterOnOwner(Window element)
        {
            return (bool)element.GetValue(CenterOnOwnerProperty);
        }


        #endregion

        /// <summary>
        /// Runs on Loaded, so the window's actual size is available for the centering math.
        /// </summary>
        private static void CenterOnOwner(object sender, EventArgs eventArgs)
        {
            var window = sender as Window;

            if (window != null)
            {
                IntPtr parentHandle = new WindowInteropHelper(window).Owner;

                // A zero owner handle means the window has no native owner, so the primary screen
                // is used.
                if (parentHandle == IntPtr.Zero)
                {
                    CenterOnScreen(window, Screen.PrimaryScreen);
                    return;
                }

                // The owner's screen is found before the minimized check because both later paths
                // use it.
                Screen parentScreen = Screen.FromHandle(parentHandle);

                // Owner not visible
                if (IsAnyWindowInParentChainMinimized(parentHandle))
                {
                    CenterOnScreen(window, parentScreen);
                    return;
                }

                // Center on owner
                ManagedRect parentWindow;
                if (GetWindowArea(parentHandle, out parentWindow))
                {
                    // Example: an owner rectangle with left 100, right 900, top 50 and bottom 650
                    // and a 400 by 300 window give top = 350 - 150 = 200 and left = 500 - 200 =
                    // 300.
                    double top = (parentWindow.Top + parentWindow.Bottom) / 2d - window.ActualHeight / 2d;
                    double left = (parentWindow.Left + parentWindow.Right) / 2d - window.ActualWidth / 2d;

                    // The proposed rectangle is truncated to whole pixels and tested against the
                    // owner screen's bounds.
                    if (
                        !parentScreen.Bounds.Contains(new System.Drawing.Rectangle(
                            new System.Drawing.Point((int)left, (int)top),
                            new System.Drawing.Size((int)window.ActualWidth, (int)window.ActualHeight))))
                    {
                        // Adjust top left so dialog appears on screen
                        Point? bottomRightWpfPoint = WpfPointToScreenPixels(window, new Point(window.ActualWidth, window.ActualHeight));
                        // Without a presentation source no overflow adjustment is made.
                        if (bottomRightWpfPoint.HasValue)
                        {
                            // Only overflow past the right and bottom edges is removed; example:
                            // screen right 1920, left 1700 and a window 400 pixels wide give x =
                            // max(0, 1700 + 400 - 1920) = 180, so left becomes 1520. Max with 0
                            // leaves an axis that already fits untouched.
                            double x = Math.Max(0, left + bottomRightWpfPoint.Value.X - parentScreen.Bounds.Right);
                            double y = Math.Max(0, top + bottomRightWpfPoint.Value.Y - parentScreen.Bounds.Bottom);
                            left = left - x;
                            top = top - y;
                        }
                    }

                    Point? wpfPoint = ScreenPixelsToWpfPoint(window, new Point(left, top));
                    // If the window has no presentation source, its position is left as it is.
                    if (wpfPoint.HasValue)
                    {
                        window.Top = wpfPoint.Value.Y;
                        window.Left = wpfPoint.Value.X;
                    }
                }
            }
        }

        /// <summary>
        /// Converts the screen's pixel bounds to WPF units when a presentation source is available.
        /// </summary>
        private static void CenterOnScreen(Window window, Screen screenToCenterOn)
        {
            Point topLeft = ScreenPixelsToWpfPoint(window, new Point(screenToCenterOn.Bounds.Left, screenToCenterOn.Bounds.Top))
                ?? new Point(screenToCenterOn.Bounds.Left, screenToCenterOn.Bounds.Top);
            Point bottomRight = ScreenPixelsToWpfPoint(window, new Point(screenToCenterOn.Bounds.Right, screenToCenterOn.Bounds.Bottom))
                ?? new Point(screenToCenterOn.Bounds.Right, screenToCenterOn.Bounds.Bottom);
            double left = (topLeft.X + bottomRight.X) / 2d - window.ActualWidth / 2d;
            double top = (topLeft.Y + bottomRight.Y) / 2d - window.ActualHeight / 2d;
            window.Top = top;
            window.Left = left;
        }

        /// <summary>
        /// Converts device pixels to WPF units with TransformFromDevice; example: at 144 DPI, a
        /// scale of 1.5, pixel 300 maps to 200 units. Returns null when the window has no
        /// presentation source.
        /// </summary>
        private static Point? ScreenPixelsToWpfPoint(Window window, Point pixelPoint)
        {
            var compositionTarget = GetCompositionTarget(window);

            if (compositionTarget == null)
            {
                return null;
            }

            return compositionTarget.TransformFromDevice.Transform(pixelPoint);
        }

        /// <summary>
        /// The reverse of ScreenPixelsToWpfPoint, through TransformToDevice, with the same null
        /// case.
        /// </summary>
        private static Point? WpfPointToScreenPixels(Window window, Point wpfPoint)
        {
            var compositionTarget = GetCompositionTarget(window);

            if (compositionTarget == null)
            {
                return null;
            }

            return compositionTarget.TransformToDevice.Transform(wpfPoint);
        }

        private static CompositionTarget GetCompositionTarget(Window window)
        {
            var source = System.Windows.PresentationSource.FromVisual(window);

            if (source == null)
            {
                return null;
            }

            return source.CompositionTarget;
        }

        /// <summary>
        /// Walks up the parent chain recursively, one level per call, stopping at the first
        /// minimized window or at a zero parent handle.
        /// </summary>
        private static bool IsAnyWindowInParentChainMinimized(IntPtr handle)
        {
            if (IsWindowMinimized(handle))
            {
                return true;
            }
            var parentHandle = GetWindowParent(handle);
            if (parentHandle == IntPtr.Zero)
            {
                return false;
            }
            return IsAnyWindowInParentChainMinimized(parentHandle);
        }

        private static bool IsWindowMinimized(IntPtr hWnd)
        {
            return User32.IsIconic(hWnd);
        }

        /// <summary>
        /// Returns the success flag from User32.GetWindowRect; when it is false, CenterOnOwner
        /// leaves the window where it is.
        /// </summary>
        private static bool GetWindowArea(IntPtr hWnd, out ManagedRect windowPosition)
        {
            return User32.GetWindowRect(hWnd, out windowPosition);
        }

        private static IntPtr GetWindowParent(IntPtr hWnd)
        {
            return User32.GetParent(hWnd);
        }
    }

}
