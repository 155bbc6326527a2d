/*
 * Implements a button that opens and closes a popup taken from the template part PART_Popup, with
 * its state kept in the two-way IsOpen property. Mouse and key handlers turn input into OnClick,
 * Open or Close according to ClickMode. Press acts on button down, Release on left button up, and
 * Hover after a timer runs for HoverTimeToClick. Every IsOpen change passes through
 * OnPropertyChanged to OnIsOpenPropertyChanged, which sets IsPressed, raises Opened or Closed, and
 * takes or releases subtree mouse capture. Closing on outside clicks, focus loss or lost capture
 * flows through OnLostMouseCapture and OnIsKeyboardFocusWithinChanged. Private flags such as
 * IsInitialOpenClick and IsContextMenuOpen carry state between these handlers.
 */
using System;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// http://msdn.microsoft.com/en-us/library/ee681627.aspx
    /// </summary>
    [TemplatePart(Name = PopupName, Type = typeof(Popup))]
    public class DropDownButton : HeaderedContentControl
    {
        /// <summary>
        /// Name the control template must give its Popup. Without it, mouse-down and key handling
        /// return early and the popup enter and leave handlers are never attached.
        /// </summary>
        private const String PopupName = "PART_Popup";
        private Popup _Popup;
        /// <summary>
        /// System.Timers.Timer raises Elapsed on a thread-pool thread, which is why HoverCompleted
        /// marshals the click through the Dispatcher.
        /// </summary>
        private Timer _hoverTimer = new Timer();
        /// <summary>
        /// Args captured when a hover starts. HoverCompleted replays them into OnClick, where their
        /// OriginalSource decides whether an open popup is released.
        /// </summary>
        private MouseEventArgs _hoverMouseEventArgs;
        /// <summary>
        /// Guards StartHoverTimer so repeated enter events during one hover do not restart the
        /// interval.
        /// </summary>
        private bool _hoverInProgress;
        /// <summary>
        /// Read-only outside this class; only the key-based setter changes it. It follows IsOpen
        /// and the Space or Enter key-down state.
        /// </summary>
        private static readonly DependencyPropertyKey IsPressedPropertyKey = DependencyProperty.RegisterReadOnly("IsPressed", typeof(bool), typeof(DropDownButton),
            new FrameworkPropertyMetadata((Boolean)false));
        public static readonly DependencyProperty IsPressedProperty = IsPressedPropertyKey.DependencyProperty;
        /// <summary>
        /// Setting IsOpen from a binding has the same effect as a click, because OnPropertyChanged
        /// routes every change to OnIsOpenPropertyChanged, which handles capture, focus and events.
        /// </summary>
        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register("IsOpen", typeof(Boolean), typeof(DropDownButton),
            new FrameworkPropertyMetadata((Boolean)false,
                FrameworkPropertyMetadataOptions.AffectsRender | FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly DependencyProperty DropDownPlacementTargetProperty = DependencyProperty.Register("DropDownPlacementTarget",
            typeof(UIElement), typeof(DropDownButton), new FrameworkPropertyMetadata((Object)null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty DropDownPlacementProperty = DependencyProperty.Register("DropDownPlacement", typeof(PlacementMode), typeof(DropDownButton),
            new FrameworkPropertyMetadata(PlacementMode.Bottom));
        public static readonly DependencyProperty ClickModeProperty = DependencyProperty.Register("ClickMode", typeof(ClickMode), typeof(DropDownButton), new FrameworkPropertyMetadata(ClickMode.Press));
        /// <summary>
        /// Copied into Timer.Interval, which is in milliseconds, so the default of 1.0 fires after
        /// about one millisecond.
        /// </summary>
        public static readonly DependencyProperty HoverTimeToClickProperty = DependencyProperty.Register("HoverTimeToClick", typeof(double), typeof(DropDownButton), new FrameworkPropertyMetadata(1.0));
        public static readonly RoutedEvent OpenedEvent;
        public static readonly RoutedEvent ClosedEvent;
        /// <summary>
        /// When false, losing keyboard focus while mouse capture is still within the control does
        /// not close the popup; the constructor starts it as true.
        /// </summary>
        public bool _closeAfterLosingFocus;

        public DropDownButton()
            : base()
        {
            _closeAfterLosingFocus = true;
            _hoverTimer.Elapsed += HoverCompleted;
        }

        static DropDownButton()
        {
            // Points the default style key at this type so a theme style for DropDownButton
            // supplies the template containing PART_Popup.
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(DropDownButton),
                new FrameworkPropertyMetadata(typeof(DropDownButton)));
            OpenedEvent = EventManager.RegisterRoutedEvent("Opened", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DropDownButton));
            ClosedEvent = EventManager.RegisterRoutedEvent("Closed", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DropDownButton));
            // Any attempt to set ContextMenu on this control reaches OnContextMenuChanged and
            // throws.
            FrameworkElement.ContextMenuProperty.OverrideMetadata(typeof(DropDownButton),
                new FrameworkPropertyMetadata(null, OnContextMenuChanged));
        }

        #region Properties

        [System.ComponentModel.ReadOnly(true)]
        public bool IsPressed
        {
            get { return (Boolean)GetValue(IsPressedProperty); }
            protected set { SetValue(IsPressedPropertyKey, value); }
        }

        [System.ComponentModel.Bindable(true)]
        public bool IsOpen
        {
            get { return (Boolean)GetValue(IsOpenProperty); }
            set { SetValue(IsOpenProperty, value); }
        }

        [System.ComponentModel.Bindable(true), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public UIElement DropDownPlacementTarget
        {
            get { return (UIElement)GetValue(DropDownPlacementTargetProperty); }
            set { SetValue(DropDownPlacementTargetProperty, value); }
        }

        [System.ComponentModel.Bindable(true), System.ComponentModel.Category("Layout")]
        public PlacementMode DropDownPlacement
        {
            get { return (PlacementMode)GetValue(DropDownPlacementProperty); }
            set { SetValue(DropDownPlacementProperty, value); }
        }

        public ClickMode ClickMode
        {
            get { return (ClickMode)GetValue(ClickModeProperty); }
            set { SetValue(ClickModeProperty, value); }
        }

        public double HoverTimeToClick
        {
            get { return (double)GetValue(HoverTimeToClickProperty); }
            set { SetValue(HoverTimeToClickProperty, value); }
        }

        #endregion

        #region Events

        public event RoutedEventHandler Opened
        {
            add { AddHandler(OpenedEvent, value); }
            remove { RemoveHandler(OpenedEvent, value); }
        }

        public event RoutedEventHandler Closed
        {
            add { AddHandler(ClosedEvent, value); }
            remove { RemoveHandler(ClosedEvent, value); }
        }

        #endregion

        #region Private Properties

        /// <summary>
        /// Set by OnContextMenuOpening and cleared by OnContextMenuClosing. While true, capture
        /// loss and clicks on the button do not close the popup.
        /// </summary>
        bool IsContextMenuOpen { get; set; }
        /// <summary>
        /// Updated by mouse moves only while the popup is open. The mouse-up handlers read it so
        /// that a release over the popup content does not close the popup.
        /// </summary>
        bool IsMouseOverDropDownContentHost { get; set; }
        /// <summary>
        /// Set when a Press-mode click opens the popup, so the following left mouse-up is swallowed
        /// instead of closing the popup again.
        /// </summary>
        bool IsInitialOpenClick { get; set; }
        /// <summary>
        /// Set on Space or Enter key down and checked on key up, so only a key press that started
        /// on this control toggles the popup.
        /// </summary>
        bool IsPopupActivateKeyDown { get; set; }

        #endregion

        #region Overrides

        private static void OnContextMenuChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            throw new NotSupportedException("ContextMenus cannot be set on DropDownButton yet");
        }

        /// <summary>
        /// Hooks the popup's enter and leave events so that hover mode can follow the mouse across
        /// both the button and the popup.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // Get references to template parts
            _Popup = GetTemplateChild(PopupName) as Popup;
            if (_Popup != null)
            {
                _Popup.MouseLeave += _Popup_MouseLeave;
                _Popup.MouseEnter += _Popup_MouseEnter;
            }
        }

        #endregion

        #region Events    

        /// <summary>
        /// Closing on outside clicks works through capture. OnIsOpenPropertyChanged captures the
        /// mouse with SubTree, and losing that capture ends up here.
        /// </summary>
        protected override void OnLostMouseCapture(MouseEventArgs e)
        {
            base.OnLostMouseCapture(e);

            if (Mouse.Captured != this)
            {
                // We have lost mouse capture because something else in the application has captured it, and 
                // not because someone clicked elsewhere on the screen.  In this case we can't use 
                // e.OriginalSource because it is the target that used to have capture, and thus it's not 
                // what other parts of our popup mechanism expect.  So we use the actual element that 
                // has captured it now.  
                if (e.OriginalSource == this)
                {
                    // Closes only if capture went nowhere or to an element outside this control's
                    // tree, and no context menu is open.
                    if ((Mouse.Captured == null ||
                        (!IsDescendant(this, Mouse.Captured as DependencyObject))) &&
                        !IsContextMenuOpen)
                    {
                        Close();
                    }
                }
                else if (IsDescendant(this, e.OriginalSource as DependencyObject))
                {
                    // One of our children actually still has capture.  This can happen in some cases 
                    // (e.g. doing a drag/drop within an editable combobox).  This results in LostMouseCapture 
                    // happening, but we still have mouse capture on a child element.  In this case we do not 
                    // want to close, and we also want to re-capture if we don't already have it. 
                    if (IsOpen && Mouse.Captured == null)
                    {
                        if (SafeNativeMethods.GetCapture() == IntPtr.Zero)
                        {
                            // We only manually re-capture if no native window holds the capture.
                            Mouse.Capture(this, CaptureMode.SubTree);
                            e.Handled = true;
                        }
                    }
                }
                else if (e.OriginalSource is ContextMenu)
                {
                    // This is possible if the contextmenu is opened on the combobox.  We want to capture 
                    // the mouse to be able to detect MouseDown in the popup to enable us to determine 
                    // whether the click is a valid click or should be ignored. 
                    Mouse.Capture(this, CaptureMode.SubTree);
                    e.Handled = true;
                }
                else
                {
                    // We've lost capture to some other element in the system (not us).  Lets close and not re-capture. 
                    Close();
                }
            }
        }

        protected override void OnContextMenuOpening(ContextMenuEventArgs e)
        {
            base.OnContextMenuOpening(e);

            IsContextMenuOpen = true;
        }

        protected override void OnContextMenuClosing(ContextMenuEventArgs e)
        {
            base.OnContextMenuClosing(e);

            IsContextMenuOpen = false;
        }

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);

            // In Release mode the click happens on mouse-up and none of the remaining logic runs.
            if (ClickMode == ClickMode.Release)
            {
                OnClick(e);
                e.Handled = true;
                return;
            }
            else if (IsOpen && !IsInitialOpenClick && !IsMouseOverDropDownContentHost)
            {
                //Safe close                
                Close();
            }

            // Clear the special flag that we set so as to eat the next mouse up.  
            if (IsInitialOpenClick)
            {
                IsInitialOpenClick = false;
            }
        }

        /// <summary>
        /// The interval is read from HoverTimeToClick when the hover starts, so a change made
        /// during a running hover applies from the next hover.
        /// </summary>
        private void StartHoverTimer(MouseEventArgs e)
        {
            if (!_hoverInProgress)
            {
                _hoverInProgress = true;
                _hoverMouseEventArgs = e;
                _hoverTimer.Interval = HoverTimeToClick;
                _hoverTimer.Enabled = true;
            }
        }

        /// <summary>
        /// Called on the UI thread from the mouse handlers and on the timer thread from
        /// HoverCompleted.
        /// </summary>
        private void StopHoverTimer()
        {
            _hoverInProgress = false;
            _hoverTimer.Enabled = false;
        }

        /// <summary>
        /// Runs on a timer thread. Dispatcher.Invoke blocks it until OnClick has run on the UI
        /// thread, and ClickMode is checked again there in case it changed while waiting.
        /// </summary>
        private void HoverCompleted(object sender, ElapsedEventArgs e)
        {
            StopHoverTimer();
            Dispatcher.Invoke(() =>
            {
                if (ClickMode == ClickMode.Hover && _hoverMouseEventArgs != null)
                {
                    OnClick(_hoverMouseEventArgs);
                }
                return;
            }, DispatcherPriority.Normal);
            _hoverInProgress = false;
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);

            // Entering the button starts the countdown and leaving before it elapses cancels it,
            // so a brief pass of the mouse does nothing.
            if (ClickMode == ClickMode.Hover)
            {
                StartHoverTimer(e);
            }
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);

            if (ClickMode == ClickMode.Hover && _hoverInProgress)
            {
                StopHoverTimer();
            }
        }

        /// <summary>
        /// Leaving the popup restarts the countdown. When the timer fires, OnClick runs with the
        /// popup open and releases capture, closing the popup, only if the args' OriginalSource is
        /// the Popup itself.
        /// </summary>
        void _Popup_MouseLeave(object sender, MouseEventArgs e)
        {
            //Send MouseLeave from pop up content up the chain
            if (ClickMode == ClickMode.Hover)
            {
                StartHoverTimer(e);
            }
        }

        /// <summary>
        /// Returning to the popup before the interval elapses cancels the pending click.
        /// </summary>
        void _Popup_MouseEnter(object sender, MouseEventArgs e)
        {
            if (ClickMode == ClickMode.Hover && _hoverInProgress)
            {
                StopHoverTimer();
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (IsOpen)
            {
                IsMouseOverDropDownContentHost = (_Popup != null) ? _Popup.IsMouseOver : false;
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            // Without a popup part there is nothing to open, so the press is left to the base
            // class.
            if (_Popup == null)
            {
                return;
            }
            if (ClickMode == ClickMode.Press)
            {
                OnClick(e);
            }
        }

        /// <summary>
        /// In Press mode the right button opens the popup just as the left one does.
        /// </summary>
        protected override void OnMouseRightButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseRightButtonDown(e);

            if (_Popup == null)
            {
                return;
            }
            if (ClickMode == ClickMode.Press)
            {
                OnClick(e);
            }
        }

        protected override void OnMouseRightButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseRightButtonUp(e);

            // A right-button release closes the popup unless it happened over the popup content.
            if (IsOpen && !IsMouseOverDropDownContentHost)
            {
                Close();
            }
        }

        /// <summary>
        /// Opens only when the mouse is over the button. When the popup is already open it does not
        /// touch IsOpen; it releases capture instead, and OnLostMouseCapture then sees Captured as
        /// null with OriginalSource as this control and closes.
        /// </summary>
        protected virtual void OnClick(MouseEventArgs e)
        {
            if (!IsOpen)
            {
                //Don't open on mouse over the button
                if (IsMouseOver)
                {
                    Open();

                    // If a drop-down is opened by the ButtonBase (which is this) OnClick or OnMouseLeftButtonDown event,
                    // this small state machine is used to ignore the subsequently fired OnMouseLeftButtonUp event
                    if (ClickMode == ClickMode.Press)
                    {
                        IsInitialOpenClick = true;
                    }
                }
            }
            else
            {
                // In Hover mode only a click whose source is the Popup itself releases capture;
                // other clicks leave the popup open.
                if (ClickMode == ClickMode.Hover)
                {
                    if (_Popup != null && _Popup == e.OriginalSource && !IsContextMenuOpen)
                    {
                        Mouse.Capture(null);
                    }
                }
                else if ((e.OriginalSource == this && e.OriginalSource == e.Source) || IsMouseReallyOver())
                {
                    // A click on the button itself, either as the direct source or within its
                    // bounds, releases capture unless a context menu is open.
                    if (!IsContextMenuOpen)
                    {
                        Mouse.Capture(null);
                    }
                }
            }

            // Marks the event handled in every case, including the hover args replayed from
            // HoverCompleted.
            e.Handled = true;
        }

        protected override void OnIsKeyboardFocusWithinChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnIsKeyboardFocusWithinChanged(e);

            // While the mouse capture is within, the popup stays open if focus is still inside or
            // if _closeAfterLosingFocus is false.
            if (IsMouseCaptureWithin)
            {
                if (IsKeyboardFocusWithin || !_closeAfterLosingFocus)
                {
                    return;
                }
            }

            // If focus leaves the MenuItem and goes somewhere else, close the menu. 
            IInputElement newFocus = null;

            if (!IsKeyboardFocusWithin)
            {
                newFocus = Keyboard.FocusedElement;
            }

            // A null focus counts as outside. IsDescendant follows logical parents first, so focus
            // inside popup content counts as inside.
            bool newFocusOutside = newFocus == null ||
                (newFocus != null && !IsDescendant(this, newFocus as DependencyObject));


            if ((IsOpen && !IsKeyboardFocusWithin) &&
                newFocusOutside)
            {
                Close();
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            if (_Popup == null)
            {
                return;
            }

            if (e.Key == Key.Space || e.Key == Key.Enter)
            {
                // Blocks the key only when Alt is held without Control. Alt+Space is ignored,
                // while plain Space or Ctrl+Alt+Space proceeds.
                if ((Keyboard.Modifiers & (ModifierKeys.Alt | ModifierKeys.Control)) != ModifierKeys.Alt)
                {
                    // A key down on the button itself also shows the button pressed. While capture
                    // is held, for example with the popup open, a key from any source may start
                    // the toggle.
                    if (!IsMouseCaptured && e.OriginalSource == this)
                    {
                        IsPopupActivateKeyDown = true;
                        IsPressed = true;
                    }
                    else if (IsMouseCaptured)
                    {
                        IsPopupActivateKeyDown = true;
                    }
                }
            }
            if (e.Key == Key.Down)
            {
                if (_Popup.Child != null)
                {
                    UIElement element = _Popup.Child;

                    // Moves focus into the popup only when focus is not already inside it.
                    // IsChildOfPopup tests ancestors only, so a key coming from the popup's root
                    // child also moves focus to the first element.
                    if (!IsChildOfPopup(e.OriginalSource as DependencyObject))
                    {
                        element.MoveFocus(new TraversalRequest(FocusNavigationDirection.First));
                        e.Handled = true;
                    }
                }
            }
            if (e.Key == Key.Up)
            {
                if (_Popup.Child != null)
                {
                    UIElement element = _Popup.Child;
                    // Same rule as for Down, but focus goes to the last focusable element in the
                    // popup.
                    if (!IsChildOfPopup(e.OriginalSource as DependencyObject))
                    {
                        element.MoveFocus(new TraversalRequest(FocusNavigationDirection.Last));
                        e.Handled = true;
                    }
                }
            }
            if (e.Key == Key.Escape)
            {
                Close();
            }
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            base.OnKeyUp(e);

            // Toggles on key up, and only when the matching key down set IsPopupActivateKeyDown.
            if ((e.Key == Key.Space || e.Key == Key.Enter) && IsPopupActivateKeyDown)
            {
                if ((Keyboard.Modifiers & (ModifierKeys.Alt | ModifierKeys.Control)) != ModifierKeys.Alt)
                {
                    e.Handled = true;
                    IsPopupActivateKeyDown = false;
                    if (!IsOpen)
                    {
                        Open();
                    }
                    else
                    {
                        Close();
                    }
                }
            }
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            if (e.Property == IsOpenProperty)
            {
                OnIsOpenPropertyChanged(e);
            }
        }

        #endregion

        #region Methods

        void Open()
        {
            if (!IsOpen)
            {
                IsOpen = true;
            }
        }

        void Close()
        {
            if (IsOpen)
            {
                IsOpen = false;
            }
        }

        /// <summary>
        /// Helper to evaluate IsMouseOver when using SnapsToDevicePixels
        /// </summary>
        bool IsMouseReallyOver()
        {
            // Tests a half-open rectangle. With ActualWidth 80, X = 79.5 is inside and X = 80 is
            // outside.
            Point hitPoint = Mouse.GetPosition(this);

            return (hitPoint.X >= 0 && hitPoint.X < ActualWidth &&
                    hitPoint.Y >= 0 && hitPoint.Y < ActualHeight);
        }

        void RaiseOpenedEvent()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(DropDownButton.OpenedEvent);
            RaiseEvent(newEventArgs);
        }

        void RaiseClosedEvent()
        {
            RoutedEventArgs newEventArgs = new RoutedEventArgs(DropDownButton.ClosedEvent);
            RaiseEvent(newEventArgs);
        }

        /// <summary>
        /// Opening sets IsPressed, raises Opened, and then takes focus and subtree capture so that
        /// clicks elsewhere end in OnLostMouseCapture. Closing releases capture first. The
        /// resulting LostMouseCapture arrives with IsOpen already false, so its Close does nothing,
        /// and Closed is raised last.
        /// </summary>
        void OnIsOpenPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            if ((Boolean)e.NewValue)
            {
                IsPressed = true;
                RaiseOpenedEvent();
                //Update state
                Keyboard.Focus(this);
                Mouse.Capture(this, CaptureMode.SubTree);
            }
            else
            {
                IsPressed = false;
                Mouse.Capture(null);
                //Update state
                Keyboard.Focus(this);
                RaiseClosedEvent();
            }
        }

        /// <summary>
        /// Starts from the parent of obj, so when obj is Popup.Child itself the result is false.
        /// Only visual parents are followed.
        /// </summary>
        bool IsChildOfPopup(DependencyObject obj)
        {
            if (_Popup != null && obj != null && _Popup.Child != null)
            {
                do
                {
                    obj = VisualTreeHelper.GetParent(obj);

                    if (obj == _Popup.Child)
                    {
                        return true;
                    }
                }
                while (obj != null);
            }

            return false;
        }

        /// <summary>
        /// Returns true when node is reference itself and false for a null node. Logical parents
        /// are preferred and visual parents are used where none exists, so popup content, which
        /// sits in a separate visual tree, can be traced back through logical links.
        /// </summary>
        internal static bool IsDescendant(DependencyObject reference, DependencyObject node)
        {
            bool isDescendant = false;

            DependencyObject parentObject = node;

            while (parentObject != null)
            {
                if (parentObject == reference)
                {
                    isDescendant = true;
                    break;
                }
                DependencyObject parent = LogicalTreeHelper.GetParent(parentObject);
                if (parent == null)
                {
                    parentObject = VisualTreeHelper.GetParent(parentObject);
                }
                else
                {
                    parentObject = parent;
                }
            }

            return isDescendant;
        }

        #endregion

    }

}
