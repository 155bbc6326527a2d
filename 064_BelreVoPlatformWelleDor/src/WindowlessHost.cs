/*
 * Bridges a windowless control into a WPF element. The host holds the element only through a weak
 * reference, so every entry point first re-fetches it and does nothing when it is gone. The
 * control-based constructor builds one set of routed-event delegates and attaches them to the
 * element. Those delegates turn keyboard, mouse and size events into calls on the control, with
 * positions scaled to device pixels by the cached DPI factors. The control calls back for focus,
 * capture, invalidation, timers, menus, cursors, bounds and text boxes. Render draws into one of
 * two shared bitmaps and publishes it through ImageSource.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// A host of a windowless control, integrating it WPF.
    /// </summary>
    internal class WindowlessHost : IWindowlessHost, IWindowlessHost2, INotifyPropertyChanged, IDisposable
    {
        /// <summary>
        /// Keyed by the control's own timer IDs. SetTimer replaces the entry for an ID, KillTimer
        /// removes it, and Dispose stops and clears them all.
        /// </summary>
        private Dictionary<uint, DispatcherTimer> _timerMap = new Dictionary<uint, DispatcherTimer>();
        /// <summary>
        /// True from ShowMenu until the menu reports completion. While set, the key, double-click
        /// and move handlers return before reaching the control. Mouse down is not gated by this
        /// flag; it checks _contextMenu instead.
        /// </summary>
        private bool _blockMouseMove = false;
        /// <summary>
        /// Non-null only while ShowMenu is inside the Show call. The mouse-down handler uses it to
        /// dismiss the menu before processing the click.
        /// </summary>
        private BlockingContextMenu _contextMenu = null;
        private BitmapSource _imageSource;
        /// <summary>
        /// Weak so the host does not keep the element alive; read it only through TryGetHostElement
        /// and null-check the result.
        /// </summary>
        private WeakReference<WelleDorBase> _hostElementWR;
        /// <summary>
        /// Two slots swapped on each UpdateChartImage. Slot 0 is rendered into and published; slot
        /// 1 holds the previously published bitmap.
        /// </summary>
        private SharedInteropBitmap[] _chartImages = new SharedInteropBitmap[2];
        private Action<SafeHBitmap, int, int> _renderFunction;
        /// <summary>
        /// Starts true so the first Render draws. Invalidate sets it, and Render clears it only
        /// after drawing into a bitmap.
        /// </summary>
        private bool _isDirty = true;
        /// <summary>
        /// NaN so that the first real position compares unequal and is forwarded.
        /// </summary>
        private Point _lastMousePos = new Point(double.NaN, double.NaN);

        #region Properties

        /// <summary>
        /// Gets the image source.
        /// </summary>
        public BitmapSource ImageSource
        {
            // Backs the bitmap the element displays; UpdateChartImage sets it on every update.
            get
            {
                return _imageSource;
            }
            private set
            {
                _imageSource = value;
                // Called from the setter, so CallerMemberName supplies "ImageSource" as the
                // changed property name.
                FirePropertyChangedEvent();
            }
        }

        /// <summary>
        /// Gets the underlying windowless control.
        /// </summary>
        public IWindowlessControl WindowlessControl { get; private set; }

        /// <summary>
        /// Gets the parent host element.  This may return null if the element has been deleted.
        /// </summary>
        /// <returns>The host element, if it still exists.</returns>
        public WelleDorBase TryGetHostElement()
        {
            WelleDorBase hostElement;
            // TryGetTarget leaves hostElement null once the element has been collected, so callers
            // receive null.
            _hostElementWR.TryGetTarget(out hostElement);
            return hostElement;
        }

        /// <summary>
        /// Device-pixel factors from TransformToDevice, as (X, Y). Stays null until getDPIScale
        /// finds a PresentationSource, and is never refreshed afterwards. The mouse handlers and
        /// CreateTextBox pass it on as is, so they may see null before the first resize or render.
        /// </summary>
        private Tuple<double, double> _dpiScale;

        /// <summary>
        /// Scales a layout size into device pixels. For example, factors of 1.5 turn 400 x 300 into
        /// 600 x 450.
        /// </summary>
        private Size getDPIScale(WelleDorBase hostElement, Size size)
        {
            if (_dpiScale == null)
            {
                var presSource = PresentationSource.FromDependencyObject(hostElement);
                double dpiWidthFactor = 1.0;
                double dpiHeightFactor = 1.0;

                // Without a presentation source the size is returned unscaled and nothing is
                // cached, so a later call tries again.
                if (presSource != null)
                {
                    dpiWidthFactor = presSource.CompositionTarget.TransformToDevice.M11;
                    dpiHeightFactor = presSource.CompositionTarget.TransformToDevice.M22;

                    _dpiScale = Tuple.Create<double, double>(dpiWidthFactor, dpiHeightFactor);
                }
                else
                {
                    return size;
                }
            }

            return new Size(size.Width * _dpiScale.Item1, size.Height * _dpiScale.Item2);
        }

        /// <summary>
        /// Event handler event.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Fire a property changed event.
        /// </summary>
        /// <param name="propertyName">Name of the property that changed.</param>
        protected void FirePropertyChangedEvent([CallerMemberName] string propertyName = null)
        {
            // The null-conditional invoke makes raising the event a no-op when nobody is
            // subscribed.
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
        #region Construction + Destruction

        //
        // This RenderFunction variation is dynamically created as a function pointer and passed to the chart control.
        //
        public WindowlessHost(WelleDorBase hostElement, Action<SafeHBitmap, int, int> renderFunction)
        {
            // This constructor only stores the render function and the weak reference. It attaches
            // no event handlers and leaves WindowlessControl unset.
            if (hostElement == null)
            {
                throw new ArgumentNullException("hostElement");
            }

            _renderFunction = renderFunction;
            _hostElementWR = new WeakReference<WelleDorBase>(hostElement);
            _contextMenu = null;
        }


        // The actual event handler members for the delegates below...Yea I know this is messy
        private RoutedEventHandler _loadedEventHandler;
        /// <summary>
        /// The delegates are kept in fields so that RemoveEventHandlers can pass the same instances
        /// that were attached.
        /// </summary>
        private KeyEventHandler _keyDownEventHandler;
        private KeyEventHandler _keyUpEventHandler;
        private MouseButtonEventHandler _mouseDownEventHandler;
        private MouseButtonEventHandler _mouseDblClickEventHandler;
        private MouseButtonEventHandler _mouseUpEventHandler;
        private MouseEventHandler _mouseMoveEventHandler;
        private MouseEventHandler _mouseLeaveEventHandler;
        private MouseWheelEventHandler _mouseWheelEventHandler;
        private SizeChangedEventHandler _sizeChangedEventHandler;

        // Now [try] to add some control over garbage collection and event handler cleanup.
        private void InitializeEventHandlers()
        {
            // Every handler first returns when the event comes from a WindowlessTextHost, so
            // typing and clicks inside an in-place text box are not also sent to the control. On
            // Loaded, the control receives the window handle of the element's HwndSource.
            _loadedEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                OnVisualParentChanged(null);
            };

            _keyDownEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                if (_blockMouseMove)
                    return;

                // Key.System marks an Alt-modified key, whose real key is in SystemKey. It is
                // forwarded as a system key with a repeat count of 1.
                if (e.Key == Key.System)
                {
                    uint key = (uint)KeyInterop.VirtualKeyFromKey(e.SystemKey);
                    WindowlessControl.SysKeyDown(key, 1, EventArgExtension.GetFlags(e));
                    e.Handled = EventArgExtension.IsHandled(e.SystemKey);
                }
                else
                {
                    uint key = (uint)KeyInterop.VirtualKeyFromKey(e.Key);
                    WindowlessControl.KeyDown(key, 1, EventArgExtension.GetFlags(e));
                    e.Handled = EventArgExtension.IsHandled(e.Key);
                }
            };

            _keyUpEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                if (_blockMouseMove)
                    return;

                // Key up also moves keyboard focus to the host element before forwarding.
                SetFocus();

                if (e.Key == Key.System)
                {
                    uint key = (uint)KeyInterop.VirtualKeyFromKey(e.SystemKey);
                    WindowlessControl.SysKeyUp(key, 1, EventArgExtension.GetFlags(e));
                    e.Handled = EventArgExtension.IsHandled(e.SystemKey);
                }
                else
                {
                    uint key = (uint)KeyInterop.VirtualKeyFromKey(e.Key);
                    WindowlessControl.KeyUp(key, 1, EventArgExtension.GetFlags(e));
                    e.Handled = EventArgExtension.IsHandled(e.Key);
                }
            };

            _mouseDownEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                // A click while a menu is open first dismisses the menu. It then re-queues the
                // same handler with the same arguments; on that second pass _contextMenu is null
                // and the click is processed normally. If the element is gone, processing
                // continues in this pass instead.
                if (_contextMenu != null)
                {
                    _contextMenu.KillMenu();
                    _contextMenu = null;

                    // kill the menu and then requeue this same mouse down event -- knowing that the next time through the context menu
                    // will be gone, and the normal chart mouse down event logic will run
                    WelleDorBase hostElement = this.TryGetHostElement();
                    if (hostElement != null)
                    {
                        hostElement.Dispatcher.BeginInvoke(_mouseDownEventHandler, s, e);
                        return;
                    }
                }

                SetFocus();

                // Converts to device pixels using _dpiScale, which may still be null here.
                Point point = EventArgExtension.GetPositionDPI(e, (UIElement)s, _dpiScale);

                // When the pointer moved since the last known position, a button-less MouseMove is
                // sent first, so the control sees the pointer at the click point before the button
                // press. Adding 0.5 before truncating rounds non-negative coordinates: 10.6
                // becomes 11 and 10.4 becomes 10.
                if (!point.Equals(_lastMousePos))
                {
                    WindowlessControl.MouseMove(EventArgExtension.GetFlagsNoButtons(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                }
                _lastMousePos = point;

                switch (e.ChangedButton)
                {
                    case MouseButton.Left:
                        WindowlessControl.LeftButtonDown(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    case MouseButton.Middle:
                        WindowlessControl.MiddleButtonDown(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    case MouseButton.Right:
                        WindowlessControl.RightButtonDown(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    // Other buttons leave the event unhandled so it keeps routing to other
                    // listeners.
                    default:
                        /* Ignore extended buttons for now */
                        e.Handled = false;
                        return;
                }

                e.Handled = true;
            };

            // Mirrors mouse down, but it is blocked while a menu is open and does no menu
            // dismissal.
            _mouseDblClickEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                if (_blockMouseMove)
                    return;

                SetFocus();

                Point point = EventArgExtension.GetPositionDPI(e, (UIElement)s, _dpiScale);

                if (!point.Equals(_lastMousePos))
                {
                    WindowlessControl.MouseMove(EventArgExtension.GetFlagsNoButtons(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                }
                _lastMousePos = point;

                switch (e.ChangedButton)
                {
                    case MouseButton.Left:
                        WindowlessControl.LeftButtonDoubleClick(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    case MouseButton.Middle:
                        WindowlessControl.MiddleButtonDoubleClick(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    case MouseButton.Right:
                        WindowlessControl.RightButtonDoubleClick(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    default:
                        /* Ignore extended buttons for now */
                        e.Handled = false;
                        return;
                }

                e.Handled = true;
            };

            // Button releases are forwarded even while a menu is open, and no catch-up move is
            // sent first. Only the recorded position is updated.
            _mouseUpEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                Point point = EventArgExtension.GetPositionDPI(e, (UIElement)s, _dpiScale);
                _lastMousePos = point;

                switch (e.ChangedButton)
                {
                    case MouseButton.Left:
                        WindowlessControl.LeftButtonUp(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    case MouseButton.Middle:
                        WindowlessControl.MiddleButtonUp(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    case MouseButton.Right:
                        WindowlessControl.RightButtonUp(EventArgExtension.GetFlags(e), (int)(point.X + 0.5), (int)(point.Y + 0.5));
                        break;
                    default:
                        /* Ignore extended buttons for now */
                        e.Handled = false;
                        return;
                }

                e.Handled = true;
            };

            _mouseMoveEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                // Moves are dropped while a menu is open and while UpdateWindow is pumping the
                // dispatcher; the next Render clears that state.
                if (_blockMouseMove || isUpdatingWindow)
                    return;

                Point point = EventArgExtension.GetPositionDPI(e, (UIElement)s, _dpiScale);
                // The position is rounded before comparing, so sub-pixel jitter is collapsed. For
                // example, 10.2 and 10.4 both become 10, and the second move is not sent. The
                // other handlers store unrounded positions, so a move after a click at a
                // fractional point is still forwarded.
                point.X = (int)(point.X + 0.5);
                point.Y = (int)(point.Y + 0.5);

                if (_lastMousePos.Equals(point))
                    return;   // Don't send two MouseMove messages

                _lastMousePos = point;

                // Unlike the catch-up move in the button handlers, this passes GetFlags, which
                // includes button state.
                WindowlessControl.MouseMove(EventArgExtension.GetFlags(e), (int)(point.X), (int)(point.Y));
            };

            _mouseLeaveEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                WindowlessControl.MouseLeave();
            };

            _mouseWheelEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                // The wheel position is DPI-scaled like the button and move handlers, so the chart
                // receives device pixels here.
                Point point = EventArgExtension.GetPositionDPI(e, (UIElement)s, _dpiScale);
                // The WPF delta is narrowed to short, and the position is rounded like the other
                // handlers.
                WindowlessControl.MouseWheel(EventArgExtension.GetFlags(e), (short)e.Delta, (int)(point.X + 0.5), (int)(point.Y + 0.5));
            };

            _sizeChangedEventHandler = (s, e) =>
            {
                if (e.Source is WindowlessTextHost)
                    return;

                WelleDorBase hostElement = this.TryGetHostElement();

                // Only resizes of the host element itself reach the control.
                if (e.Source != hostElement)
                    return;

                // The new layout size is converted to device pixels and truncated. The control is
                // resized to that, and a redraw is requested.
                var realSize = getDPIScale(hostElement, e.NewSize);

                WindowlessControl.SetSize((int)realSize.Width, (int)realSize.Height);
                Invalidate();
            };
        }

        /// <summary>
        /// Does nothing if the element was already collected. Handlers are added without
        /// handledEventsToo, so events already marked handled do not reach them.
        /// </summary>
        private void AttachEventHandlers()
        {
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement != null)
            {
                hostElement.AddHandler(FrameworkElement.LoadedEvent, _loadedEventHandler);
                hostElement.AddHandler(UIElement.KeyDownEvent, _keyDownEventHandler);
                hostElement.AddHandler(UIElement.KeyUpEvent, _keyUpEventHandler);
                hostElement.AddHandler(UIElement.MouseDownEvent, _mouseDownEventHandler);
                hostElement.AddHandler(Control.MouseDoubleClickEvent, _mouseDblClickEventHandler);
                hostElement.AddHandler(UIElement.MouseUpEvent, _mouseUpEventHandler);
                hostElement.AddHandler(UIElement.MouseMoveEvent, _mouseMoveEventHandler);
                hostElement.AddHandler(UIElement.MouseLeaveEvent, _mouseLeaveEventHandler);
                hostElement.AddHandler(UIElement.MouseWheelEvent, _mouseWheelEventHandler);
                hostElement.AddHandler(FrameworkElement.SizeChangedEvent, _sizeChangedEventHandler);
            }
        }

        /// <summary>
        /// Each delegate is nulled after removal, so a second call removes nothing. If the element
        /// is already gone, nothing is removed and the fields keep their delegates.
        /// </summary>
        private void RemoveEventHandlers()
        {
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement == null)
                return;

            if (_loadedEventHandler != null)
            {
                hostElement.RemoveHandler(FrameworkElement.LoadedEvent, _loadedEventHandler);
                _loadedEventHandler = null;
            }

            if (_keyDownEventHandler != null)
            {
                hostElement.RemoveHandler(UIElement.KeyDownEvent, _keyDownEventHandler);
                _keyDownEventHandler = null;
            }

            if (_keyUpEventHandler != null)
            {
                hostElement.RemoveHandler(UIElement.KeyUpEvent, _keyUpEventHandler);
                _keyUpEventHandler = null;
            }

            if (_mouseDownEventHandler != null)
            {
                hostElement.RemoveHandler(UIElement.MouseDownEvent, _mouseDownEventHandler);
                _mouseDownEventHandler = null;
            }

            if (_mouseDblClickEventHandler != null)
            {
                hostElement.RemoveHandler(Control.MouseDoubleClickEvent, _mouseDblClickEventHandler);
                _mouseDblClickEventHandler = null;
            }

            if (_mouseUpEventHandler != null)
            {
                hostElement.RemoveHandler(UIElement.MouseUpEvent, _mouseUpEventHandler);
                _mouseUpEventHandler = null;
            }

            if (_mouseMoveEventHandler != null)
            {
                hostElement.RemoveHandler(UIElement.MouseMoveEvent, _mouseMoveEventHandler);
                _mouseMoveEventHandler = null;
            }

            if (_mouseLeaveEventHandler != null)
            {
                hostElement.RemoveHandler(UIElement.MouseLeaveEvent, _mouseLeaveEventHandler);
                _mouseLeaveEventHandler = null;
            }

            if (_mouseWheelEventHandler != null)
            {
                hostElement.RemoveHandler(UIElement.MouseWheelEvent, _mouseWheelEventHandler);
                _mouseWheelEventHandler = null;
            }

            if (_sizeChangedEventHandler != null)
            {
                hostElement.RemoveHandler(FrameworkElement.SizeChangedEvent, _sizeChangedEventHandler);
                _sizeChangedEventHandler = null;
            }
        }

        /// <summary>
        /// Create a new instance of the WindowlessHost class.
        /// </summary>
        /// <param name="hostElement">The parent host element.</param>
        /// <param name="windowlessControl">The windowless control to host.</param>
        public WindowlessHost(WelleDorBase hostElement, IWindowlessControl windowlessControl)
        {
            //
            // This ctor variation is a wrapper around an unmanaged COM component
            //

            if (hostElement == null)
            {
                throw new ArgumentNullException("hostElement");
            }

            if (windowlessControl == null)
            {
                throw new ArgumentNullException("windowlessElement");
            }

            // The control must be stored before SetHost, because the control may call back into
            // this host right away.
            WindowlessControl = windowlessControl;

            _hostElementWR = new WeakReference<WelleDorBase>(hostElement);
            windowlessControl.SetHost(this);
            // Rendering goes through the control's Render method, bound as a delegate at
            // construction.
            _renderFunction = WindowlessControl.Render;  // By passing through the WindowlessControl we can intercept that event and count the number of times that we've render the chart

            // InitializeEventHandlers must run before AttachEventHandlers; otherwise AddHandler
            // would receive the still-null delegate fields.
            InitializeEventHandlers();
            AttachEventHandlers();
        }

        #endregion

        #region IWindowlessHost implementation

        /// <summary>
        /// Called in WPF when the host's visual parent changes.
        /// </summary>
        /// <param name="oldParent">The old visual parent.</param>
        public void OnVisualParentChanged(DependencyObject oldParent)
        {
            // The oldParent argument is not used. The control receives the handle of the window
            // now showing the element, and nothing happens outside an HwndSource or without a
            // control.
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement != null)
            {
                HwndSource hwndSource = PresentationSource.FromVisual(hostElement) as HwndSource;

                if (hwndSource != null && WindowlessControl != null)
                {
                    WindowlessControl.SetHostHwnd(hwndSource.Handle);
                }
            }
        }

        /// <summary>
        /// Set keyboard focus.
        /// </summary>
        public void SetFocus()
        {
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement != null)
            {
                hostElement.Focus();
            }
        }

        /// <summary>
        /// Mouse capture the control.
        /// </summary>
        public void SetCapture()
        {
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement != null)
            {
                // Capture is queued on the dispatcher rather than taken now. A SetCapture followed
                // by ReleaseCapture therefore runs in call order, after the work already queued.
                hostElement.Dispatcher.BeginInvoke(new Func<bool>(hostElement.CaptureMouse));
            }
        }

        /// <summary>
        /// Release mouse capture.
        /// </summary>
        public void ReleaseCapture()
        {
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement != null)
            {
                hostElement.Dispatcher.BeginInvoke(new Action(hostElement.ReleaseMouseCapture));
            }
        }

        /// <summary>
        /// Invalidate the control.
        /// </summary>
        public void Invalidate()
        {
            // The flag is set before InvalidateVisual so the render pass that follows actually
            // redraws.
            _isDirty = true;

            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement != null)
            {
                hostElement.InvalidateVisual();
            }
        }

        /// <summary>
        /// Set by UpdateWindow and cleared only at the start of Render. Until then, further
        /// UpdateWindow calls return immediately and mouse moves are ignored.
        /// </summary>
        private Boolean isUpdatingWindow;

        /// <summary>
        /// Force a window message pump update.
        /// </summary>
        public void UpdateWindow()
        {
            if (isUpdatingWindow)
            {
                return;
            }
            isUpdatingWindow = true;

            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement != null)
            {
                // This synchronous Invoke of an empty action blocks until the dispatcher reaches
                // Render priority. Pending work at that priority or higher runs first.
                hostElement.Dispatcher.Invoke(DispatcherPriority.Render, new Action(() => { }));
            }
        }

        /// <summary>
        /// Show a context menu.
        /// </summary>
        /// <param name="menu">The menu to show.</param>
        /// <returns></returns>
        public bool ShowMenu(IWindowlessMenu menu)
        {
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement != null)
            {
                // Mouse moves are blocked and the completion handler is subscribed before Show.
                // After Show returns, the field is cleared and the COM menu object is released;
                // the menu reference is not usable after this call. The method returns true even
                // when the element is gone and no menu was shown.
                _contextMenu = new BlockingContextMenu(menu, hostElement, WindowlessControl);
                _blockMouseMove = true;
                _contextMenu.MenuComplete += contextMenu_MenuComplete;
                _contextMenu.Show();
                _contextMenu = null;
                Marshal.ReleaseComObject(menu);
            }
            return true;
        }

        private void contextMenu_MenuComplete(object sender, EventArgs e)
        {
            // Unsubscribing detaches this host from the finished menu instance.
            _blockMouseMove = false;
            (sender as BlockingContextMenu).MenuComplete -= contextMenu_MenuComplete;
        }

        /// <summary>
        /// Set a timer.
        /// </summary>
        /// <param name="timerID">The timer ID.</param>
        /// <param name="elapsedMS">The number of milliseconds until the timer triggers.</param>
        /// <returns>The new timer ID, or 0 if failed.</returns>
        public uint SetTimer(uint timerID, uint elapsedMS)
        {
            // Re-arming an existing ID stops its old timer and replaces the map entry. The stopped
            // timer keeps its own Tick handler but no longer fires.
            if (_timerMap.ContainsKey(timerID))
            {
                _timerMap[timerID].Stop();
            }

            // DispatcherTimer repeats, so the control receives a tick with this ID every interval
            // until KillTimer or Dispose. The tick runs at Input priority on this dispatcher.
            _timerMap[timerID] = new DispatcherTimer(DispatcherPriority.Input) { Interval = TimeSpan.FromMilliseconds(elapsedMS), IsEnabled = true };
            _timerMap[timerID].Tick += (s, e) => { WindowlessControl.DispatchTimerEvent(timerID); };

            // The requested ID is returned unchanged.
            return timerID;
        }

        /// <summary>
        /// Kill a timer.
        /// </summary>
        /// <param name="timerID">The timer ID.</param>
        /// <returns>Whether the timer was killed successfully.</returns>
        public bool KillTimer(uint timerID)
        {
            // Returns false for an unknown or already killed ID.
            if (!_timerMap.ContainsKey(timerID))
            {
                return false;
            }

            _timerMap[timerID].Stop();
            _timerMap.Remove(timerID);
            return true;
        }

        /// <summary>
        /// Get the host rectangle on the screen.
        /// </summary>
        /// <returns>The host rectangle.</returns>
        public RECT GetBounds()
        {
            // Returns an all-zero rectangle when the element is gone.
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement == null)
            {
                return new RECT();
            }

            // All four corners are mapped to the screen because a rotated or flipped transform can
            // reorder them; the min and max give the bounding box.
            Point[] p = new Point[]
            {
                hostElement.PointToScreen(new Point(0, 0)),
                hostElement.PointToScreen(new Point(0, hostElement.ActualHeight)),
                hostElement.PointToScreen(new Point(hostElement.ActualWidth, 0)),
                hostElement.PointToScreen(new Point(hostElement.ActualWidth, hostElement.ActualHeight))
            };

            // Each edge is rounded. For example, corner X values 100.3 and 350.7 give Left 100 and
            // Right 351.
            return new RECT
            {
                Left = (int)(p.Select(l => l.X).Min() + 0.5),
                Top = (int)(p.Select(l => l.Y).Min() + 0.5),
                Right = (int)(p.Select(l => l.X).Max() + 0.5),
                Bottom = (int)(p.Select(l => l.Y).Max() + 0.5)
            };
        }

        /// <summary>
        /// Set the host cursor.
        /// </summary>
        /// <param name="cursorName">The cursor name.</param>
        /// <returns>Whether the set was successful.</returns>
        public bool SetCursor(string cursorName)
        {
            WelleDorBase hostElement = this.TryGetHostElement();
            if (hostElement == null)
            {
                return false;
            }

            Cursor cursor = WelleDorCursor.GetCursor(cursorName);

            // The cursor is assigned only when it differs, so an unchanged request does not touch
            // the property.
            if (cursor != hostElement.Cursor)
            {
                hostElement.Cursor = cursor;
            }
            return true;
        }

        #endregion
        #region Render

        /// <summary>
        /// Render the content.  This is done on an offscreen buffer, so it's safe to call from the UI thread or a background thread.
        /// </summary>
        /// <param name="renderSize">The size of the content.</param>
        public void Render(Size renderSize)
        {
            WelleDorBase hostElement = this.TryGetHostElement();
            // Cleared even when nothing is drawn, so a pending UpdateWindow releases mouse-move
            // blocking on the next render pass.
            isUpdatingWindow = false;

            // Skips when nothing changed, the size is under one unit, or the element is gone.
            if (!_isDirty || renderSize.Width < 1.0 || renderSize.Height < 1.0 || hostElement == null)
            {
                return;
            }

            var realSize = getDPIScale(hostElement, renderSize);

            UpdateChartImage(realSize);

            if (_chartImages[0] != null)
            {
                // The bitmap was sized from the truncated device size, but the render function
                // receives one pixel more than the rounded size. For example, a width of 600.4
                // gives a bitmap 600 wide and a render width of 601.
                _renderFunction(_chartImages[0].HBitmap, (int)(realSize.Width + 1.5), (int)(realSize.Height + 1.5));
                // Invalidate makes WPF re-read the shared memory section, so the newly drawn
                // pixels appear.
                _chartImages[0].InteropBitmap.Invalidate();
                // Dirty is cleared only when a bitmap exists. In design mode no bitmap is created,
                // so the flag stays set.
                _isDirty = false;
            }
        }

        private void UpdateChartImage(Size size)
        {
            WelleDorBase hostElement = this.TryGetHostElement();

            // Nothing is allocated or published without an element or in design mode.
            if (hostElement == null || DesignerProperties.GetIsInDesignMode(hostElement))
                return;

            // The chart control doesn't like fractional sizes or sizing down by one.
            int width = (int)size.Width;
            int height = (int)size.Height;

            // To avoid frequent recreation of the bitmap, create a buffer that is bigger than the image.
            int buffer = 0;

            // Swapping first makes successive updates alternate between the two bitmaps. The one
            // currently displayed moves to slot 1 while slot 0 is rendered into.
            SwapBackBuffer();

            // With buffer at 0, these tests reduce to any width or height change. For example, a
            // 600 x 450 bitmap is replaced for 601 x 450 and also for 599 x 450. A null slot, as
            // on the first two updates, is always filled.
            if (_chartImages[0] == null
                || width > _chartImages[0].HBitmap.Width
                || height > _chartImages[0].HBitmap.Height
                || width < _chartImages[0].HBitmap.Width - 2 * buffer
                || height < _chartImages[0].HBitmap.Height - 2 * buffer)
            {
                int bitmapWidth = width + buffer;
                int bitmapHeight = height + buffer;

                if (_chartImages[0] != null)
                {
                    _chartImages[0].Dispose();
                }

                // SharedInteropBitmap raises both dimensions to at least 1, so a zero size still
                // allocates.
                _chartImages[0] = new SharedInteropBitmap(bitmapWidth, bitmapHeight);
            }

            // Set on every update, so PropertyChanged fires even when the size is unchanged and
            // the element swaps to the other bitmap.
            ImageSource = _chartImages[0].InteropBitmap;
        }

        private void SwapBackBuffer()
        {
            // A plain exchange of the two slots; either may be null.
            SharedInteropBitmap swap = _chartImages[0];
            _chartImages[0] = _chartImages[1];
            _chartImages[1] = swap;
        }

        #endregion
        #region Destructor + IDisposable

        /// <summary>
        /// Finalize the WindowlessHost.
        /// </summary>
        ~WindowlessHost()
        {
            // Passes false, so the finalizer releases nothing here; each SharedInteropBitmap's own
            // finalizer removes its memory pressure.
            Dispose(false);
        }

        /// <summary>
        /// Dispose of the host and managed objects.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Called by the destructor and the dispose method.
        /// </summary>
        /// <param name="disposing">If set to true, the method has been called directly or indirectly.  If
        /// false, it's being finalized by the runtime.</param>
        protected void Dispose(bool disposing)
        {
            // Everything released below is reached only through Dispose.
            if (!disposing)
            {
                return;
            }

            // Handlers are removed first, while the weak reference may still resolve, so no routed
            // event reaches a control that is about to be cleared.
            RemoveEventHandlers();

            foreach (DispatcherTimer timer in _timerMap.Values)
            {
                timer.Stop();
            }
            _timerMap.Clear();

            if (WindowlessControl != null)
            {
                // SetHost(null) drops the control's reference back to this host before the control
                // reference is cleared.
                WindowlessControl.SetHost(null);
                WindowlessControl = null;
            }

            if (_chartImages != null)
            {
                // Both bitmaps are disposed, skipping empty slots, which releases their file
                // mappings and memory pressure.
                foreach (SharedInteropBitmap ci in _chartImages.Where(ci => ci != null))
                {
                    ci.Dispose();
                }
                _chartImages = null;
            }

            // Clearing ImageSource raises PropertyChanged so bound consumers drop the bitmap.
            ImageSource = null;
        }
        #endregion
        #region Text box creation

        public IWindowlessTextHost CreateTextBox(IWindowlessTextBox textBox, string initialText, bool allowNewLines)
        {
            WelleDorBase hostElement = TryGetHostElement();
            if (hostElement != null)
            {
                // The text host receives the cached DPI factors, which are null if no resize or
                // render has computed them yet.
                var host = new WindowlessTextHost(hostElement, textBox, initialText, allowNewLines,  _dpiScale);
                hostElement.TextBoxContainer.Children.Add(host);

                // Focus and selection are deferred until after the current dispatcher work, when
                // the newly added text host has been processed. The caret is placed at the end,
                // then all text is selected.
                hostElement.Dispatcher.BeginInvoke(new Action(() =>
                {
                    host.Focus();
                    host.CaretIndex = host.Text.Length;
                    host.SelectAll();
                }));
                return host;
            }

            // Returns null when the element no longer exists.
            return null;
        }
        #endregion
    }
}
