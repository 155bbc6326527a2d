/*
 * Holds three window helpers. HotkeyCommand binds a Windows Forms key chord to an ICommand and can
 * print that chord as text. AsyncWindowSpawner<T> builds a progress window on its own STA thread
 * with its own dispatcher loop, and ends that loop on Dispose or when an INotifyWorkloadFinished
 * notifier fires. A static flag on the non-generic base lets only one such window exist at a time,
 * across all spawner types. WindowDragMovingHelper listens to a control's preview mouse events. It
 * drags the target window while the left button is held, restores a maximized window under the
 * cursor before the drag, and toggles maximized state on double click.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Threading;
using BrataRex;
using BelreVo.SDM.WPF.Controls.General;
using BelreVo.SDM.WPF.Model.Interface;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;

namespace BelreVo.SDM.WPF.Utilities
{
    public class HotkeyCommand
	{
        /// <summary>
        /// Keys in the order the constructor received them, with each modifier as its own entry;
        /// HotkeyDescription uses this list.
        /// </summary>
        public readonly List<Keys> AllKeys;
        public readonly ICommand Command;
        /// <summary>
        /// Bitwise OR of all keys, which is how Windows Forms Keys encodes a chord, e.g.
        /// Keys.Control | Keys.S.
        /// </summary>
        public readonly Keys FinalKeyCombination;
        
		/// <summary>
		/// Should not be visible in QuickActionMenu when the command is disabled
		/// </summary>
		public readonly bool ShouldAppearInQuickActionMenu;

        /// <summary>
        /// Easier to locate each hotcey item in QAM
        /// </summary>
        public readonly string Title;

        /// <summary>
        /// Two-key chord: (Keys.Control, Keys.S) gives FinalKeyCombination Control | S and the
        /// description "Ctrl + S".
        /// </summary>
        public HotkeyCommand(Keys modifierKey, Keys mainKey, ICommand command, string title, bool shouldAppearInQuickActionMenu = true)
        {
            this.AllKeys = new List<Keys> { modifierKey, mainKey };
            this.Command = command;
            this.FinalKeyCombination = modifierKey | mainKey;
            this.Title = title;
            this.ShouldAppearInQuickActionMenu = shouldAppearInQuickActionMenu;
        }

        /// <summary>
        /// Single key with no modifier; FinalKeyCombination is the key itself.
        /// </summary>
        public HotkeyCommand(Keys key, ICommand command, string title, bool shouldAppearInQuickActionMenu = true)
        {
            this.AllKeys = new List<Keys> { key };
            this.Command = command;
            this.FinalKeyCombination = key;
            this.Title = title;
            this.ShouldAppearInQuickActionMenu = shouldAppearInQuickActionMenu;
        }

        public HotkeyCommand(Keys modifierKey1, Keys modifierKey2, Keys mainKey, ICommand command, string title, bool shouldAppearInQuickActionMenu = true)
        {
            // The main key sits between the two modifiers in AllKeys, but HotkeyDescription
            // reorders modifiers anyway, so (Shift, Control, F) still prints "Ctrl + Shift + F".
            this.AllKeys = new List<Keys> { modifierKey1, mainKey, modifierKey2 };
            this.Command = command;
            this.FinalKeyCombination = modifierKey1 | mainKey | modifierKey2;
            this.Title = title;
            this.ShouldAppearInQuickActionMenu = shouldAppearInQuickActionMenu;
        }

        /// <summary>
        /// Puts the modifiers first, in the fixed order Ctrl, Alt, Shift, then any other keys in
        /// stored order, all joined by " + ". The work is done on a copy, so AllKeys is left
        /// unchanged.
        /// </summary>
        public string HotkeyDescription
        {
            get
            {
                List<Keys> tempList = new List<Keys>(this.AllKeys);
                StringBuilder stringBuilder = new StringBuilder();

                // Only the exact values Keys.Control, Keys.Alt and Keys.Shift count as modifiers
                // here; a key such as Keys.ControlKey falls through and is printed by its enum
                // name.
                if (tempList.Contains(Keys.Control))
                {
                    stringBuilder.Append("Ctrl");
                    tempList.Remove(Keys.Control);
                }

                if (this.AllKeys.Contains(Keys.Alt))
                {
                    // The separator is added only when something is already written, so the first
                    // part has no leading " + ".
                    stringBuilder.Append(stringBuilder.Length == 0 ? "Alt" : " + Alt");
                    tempList.Remove(Keys.Alt);
                }

                if (this.AllKeys.Contains(Keys.Shift))
                {
                    stringBuilder.Append(stringBuilder.Length == 0 ? "Shift" : " + Shift");
                    tempList.Remove(Keys.Shift);
                }

                // Any key not removed as a modifier is printed with Keys.ToString, e.g. "F5".
                foreach (Keys remainKey in tempList)
                {
                    stringBuilder.Append(stringBuilder.Length == 0 ? remainKey.ToString() : " + " + remainKey.ToString());
                }

                return stringBuilder.ToString();
            }
        }
    }

    /// <summary>
    /// Carries no data; only its type marks a separator entry among hotkey items.
    /// </summary>
    public class HotkeyCommandSeperator {}

    /// <summary>
    /// Responsible for spawning and controlling(closing) workloading indicator window
    /// Singleton pattern
    /// </summary>
    public abstract class AsyncWindowSpawner : IDisposable
    {
        /// <summary>
        /// Static variable...  Umm, is this going to break anything? It seems be safe for current use
        /// Will decrease accessibility if this flag is no need to be shared to all indicator spawers
        /// </summary>
        protected static bool IsAnySpawnerAlive;

        /// <summary>
        /// Set in the constructor and true only when no spawner was alive at that moment, so only
        /// that instance may shut down its window and clear the shared flag on Dispose.
        /// </summary>
        protected readonly bool _shouldDispose;

        /// <summary>
        /// Per-instance lock around _isDisposeCalled, which the spawning thread reads while the
        /// creating thread may set it.
        /// </summary>
        protected readonly object _disposeCheckingLocker = new object();

        private bool _isDisposeCalled;

        /// <summary>
        /// Tells the spawning thread not to show its window or start its dispatcher loop once
        /// Dispose has run.
        /// </summary>
        public bool IsDisposeCalled
        {
            get
            {
                lock (_disposeCheckingLocker)
                {
                    return _isDisposeCalled;
                }
            }
            set
            {
                lock (_disposeCheckingLocker)
                {
                    _isDisposeCalled = value;
                }
            }
        }

        /// <summary>
        /// Runs before the derived constructor body, so _shouldDispose reflects the shared flag
        /// from before this instance could set it.
        /// </summary>
        protected AsyncWindowSpawner()
        {
            //corresponding dispose should only be invoked when the spawner is successfully initialized. 
            _shouldDispose = !IsAnySpawnerAlive;
        }

        /// <summary>
        /// By default this method do nothing unless spawner is initialized and not spawning, ignore it
        /// </summary>
        public virtual void Dispose()
        {
        }
    }

    /// <summary>
    /// Should lock when invoking to ensure no race condition occurs
    /// </summary>
    public class AsyncWindowSpawner<T> : AsyncWindowSpawner
        where T : PlaceHolderFillingWindow
    {
        private PlaceHolderFillingWindow _window;

        private Dispatcher _windowDispatcher;

        /// <summary>
        /// Chains to the window-creating constructor first, then subscribes so the window is
        /// disposed when the notifier raises WorkloadFinished.
        /// </summary>
        public AsyncWindowSpawner(Func<T> windowCreator, INotifyWorkloadFinished notifier) : this(windowCreator)
        {
            notifier.WorkloadFinished += NotifierOnWorkloadFinished;
        }
            
        /// <summary>
        /// Creates the window on a new thread and blocks until the window and its dispatcher exist,
        /// so Dispose can reach that dispatcher as soon as the constructor returns.
        /// </summary>
        public AsyncWindowSpawner(Func<T> windowCreator) 
        {
            lock (_disposeCheckingLocker)
            {
                //Shouldn't initialize if another instance is initialized.
                if (IsAnySpawnerAlive)
                {
                    // Leaves _window and _windowDispatcher null, and _shouldDispose is false as
                    // well, so Dispose on this instance does nothing.
                    return;
                }
            }

            var resetEvent = new System.Threading.AutoResetEvent(false);

            // A WPF window belongs to the thread that creates it, so the window is created, shown
            // and pumped entirely on this thread.
            var thread = new System.Threading.Thread(() =>
            {
                _window = windowCreator.Invoke();
                _windowDispatcher = Dispatcher.CurrentDispatcher;

                // Signalled before Show, so the caller is released once the dispatcher is captured
                // and does not wait for the window to appear.
                resetEvent.Set();

                // If Dispose already ran, the window is never shown and the thread ends without a
                // message loop.
                if (!IsDisposeCalled)
                {
                    _window.Show();
                    // Blocks this thread and pumps messages for the window until Dispose calls
                    // BeginInvokeShutdown.
                    Dispatcher.Run();
                }
            });

            // WPF requires a single-threaded apartment for UI threads.
            thread.SetApartmentState(System.Threading.ApartmentState.STA);
            thread.Name = "AsyncWindowSpawningThread";
            // A background thread does not keep the process alive if the window is never shut
            // down.
            thread.IsBackground = true;
            thread.Start();

            resetEvent.WaitOne();
            // Set only after the window exists, and it marks a progress window as alive for every
            // spawner type.
            IsAnySpawnerAlive = true;
        }

        /// <summary>
        /// Makes a spawner with no window; AppEnvironment returns one when there is no active
        /// window, so callers can dispose the result either way.
        /// </summary>
        public AsyncWindowSpawner()
        {
        }

        /// <summary>
        /// Dispose only queues a shutdown on the window's dispatcher, so this handler may run on
        /// any thread.
        /// </summary>
        private void NotifierOnWorkloadFinished(object sender, EventArgs eventArgs)
        {
            Dispose();
        }

        /// <summary>
        /// Only the instance that created the window acts. Later calls skip the shutdown, because
        /// the first call clears _windowDispatcher.
        /// </summary>
        public override void Dispose()
        {
            if (!_shouldDispose)
            {
                return;
            }

            if (_windowDispatcher != null)
            {
                lock (_disposeCheckingLocker)
                {
                    // Queues the shutdown at Background priority, so work already queued at higher
                    // priority runs first; the shutdown ends Dispatcher.Run and the thread.
                    // Monitor locks are reentrant, so setting IsDisposeCalled inside this lock
                    // does not block.
                    _windowDispatcher.BeginInvokeShutdown(DispatcherPriority.Background);
                    IsDisposeCalled = true;
                    _windowDispatcher = null;
                }
            }

            // Cleared even if no window dispatcher was captured, so a later spawner can create a
            // new window.
            IsAnySpawnerAlive = false;
        }
    }

    /// <summary>
    /// Responsible for draging window using any controls that implements IWindowDragMovingControl.
    /// </summary>
    public class WindowDragMovingHelper
    {
        #region Fields

        private readonly IWindowDragMovingControl _eventSource;
        private readonly Window _targetWindow;

        /// <summary>
        /// Press position relative to the window, in WPF units; default(Point) means there is no
        /// active press.
        /// </summary>
        private Point _mouseDownPoint;
        /// <summary>
        /// Size last seen in Normal state; it sizes the restored window when a drag starts from
        /// maximized.
        /// </summary>
        private Size _normalStateSize;

        #endregion

        public WindowDragMovingHelper(IWindowDragMovingControl source, Window target)
        {
            _eventSource = source;
            _targetWindow = target;

            _eventSource.PreviewMouseDown += EventSourceOnPreviewMouseDown;
            _eventSource.PreviewMouseUp += EventSourceOnPreviewMouseUp;
            _eventSource.PreviewMouseMove += EventSourceOnPreviewMouseMove;
        }

        /// <summary>
        /// Reads the live mouse state rather than the event args, so it also works in move events.
        /// </summary>
        private bool IsMouseLeftButtonDown => Mouse.LeftButton == MouseButtonState.Pressed;

        #region Event Handling

        /// <summary>
        /// A move counts as a drag only while the left button is held and the control allows
        /// dragging. Otherwise dragging is switched off and the press point is reset, so a later
        /// move needs a fresh press.
        /// </summary>
        private void EventSourceOnPreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (!IsMouseLeftButtonDown || !_eventSource.IsDragMovingEnabled)
            {
                _eventSource.IsDragMovingEnabled = false;
                _mouseDownPoint = default(Point);
                return;
            }

            var curMousePt = Mouse.GetPosition(_targetWindow);

            // Moves that IsDifferenceWithinTolerance accepts with a tolerance of 3 are ignored, so
            // a simple click does not start a drag.
            if (curMousePt.IsDifferenceWithinTolerance(_mouseDownPoint, 3))
            {
                return;
            }

            //The window is maxmized -- treated as unmaxmized it was moued
            if (_targetWindow.WindowState == WindowState.Maximized)
            {
                // Top keeps the cursor at the vertical offset it had on press: pressed 20 units
                // below the top edge at screen Y 500 gives Top 480.
                var mouseScreenPt = _targetWindow.PointToScreen(curMousePt);
                _targetWindow.Top = mouseScreenPt.Y - _mouseDownPoint.Y;

				//Ensures the dpi scaling of the window is synced with its move destination.
                _targetWindow.Left = GetDesiredWindowLeftPosition(mouseScreenPt);

				// Restoring after Top and Left are set makes the window reappear under the cursor
				// at its normal size.
				_targetWindow.WindowState = WindowState.Normal;
            }

            // DragMove needs the left button held, which the first check ensures, and it moves the
            // window until the button is released.
            _targetWindow.DragMove();
        }

        /// <summary>
        ///     Calculate next left (X) coordinate of SDM based on mouse position and screen resolution
        /// </summary>
        private double GetDesiredWindowLeftPosition(Point mouseDownPoint)
        {
			//Previous maximized size
            double windowLeftPos = mouseDownPoint.X - _normalStateSize.Width / 2;
            // Centres the normal-size window on the cursor and clamps it to the cursor's screen.
            // With width 800 on a screen spanning 0 to 1920: X 300 gives -100, clamped to 0; X
            // 1800 gives a right edge of 2200, so 1920 - 800 = 1120; X 1000 gives 600.
            double windowRightPos = mouseDownPoint.X + _normalStateSize.Width / 2;

            // A one-pixel rectangle at the cursor picks the screen that contains that point.
            var curScreen =  Screen
                .FromRectangle(new System.Drawing.Rectangle(mouseDownPoint.X.ToInt(), mouseDownPoint.Y.ToInt(), 1, 1)); 

            if (windowLeftPos < curScreen.Bounds.Left)
            {
                return curScreen.Bounds.Left;
            }
            if (windowRightPos > curScreen.Bounds.Right)
            {
                return curScreen.Bounds.Right - _normalStateSize.Width;
            }

            return windowLeftPos;
        }
        
		private void EventSourceOnPreviewMouseUp(object sender, MouseButtonEventArgs e)
		{

		}

		/// <summary>
		/// Only the first click of a sequence records the press point. The size is captured only in
		/// Normal state, so a maximized size never replaces the restored size.
		/// </summary>
		private void EventSourceOnPreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 1)
            {
                if (_targetWindow.WindowState == WindowState.Normal)
                {
                    _normalStateSize = _targetWindow.RenderSize;
                }

                _mouseDownPoint = Mouse.GetPosition(_targetWindow);
            }
            else if (e.ClickCount == 2 && _eventSource.IsDragMovingEnabled)
            {
                // A double click toggles maximize only when dragging is enabled for the control.
                OnEventSourceMouseDoubleClicked();
            }
        }

        #endregion

        private void OnEventSourceMouseDoubleClicked()
        {
            // A minimized window is left as it is.
            if (_targetWindow.WindowState == WindowState.Maximized)
            {
                _targetWindow.WindowState = WindowState.Normal;
            }
            else if (_targetWindow.WindowState == WindowState.Normal)
            {
                _targetWindow.WindowState = WindowState.Maximized;
            }
        }
    }
}
