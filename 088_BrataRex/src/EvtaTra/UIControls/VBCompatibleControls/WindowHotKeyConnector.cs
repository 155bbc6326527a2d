using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using EvtaTra.Utilities;
using DMUtilities;
using Screen = System.Windows.Forms.Screen;

namespace EvtaTra.UIControls.VBCompatibleControls
{
    /// <summary>
    /// This class allows the attachment of hotkey commands to a window. The attachment is made by using <see cref="Attach"/>.
    /// Each key command is associated with a window command. This association is modeled after MS Word - when one maximizes the Word window,
    /// for example, they will see that the hotkey commands execute the same tasks on the Word window as they would on Windows screen in normal mode.
    /// </summary>
    /// <remarks>
    /// I suspect that the reason why hotkey commands are not common is because the window must have focus for them to work. This is only relevant, however,
    /// if a control on the window is designed to capture scroll keys, but even then, it might make more sense to implement control-specific keys only. The benefit of a
    /// window-based hotkey is very obvious: new commands. For example, the hotkey commands attached to general dialog windows reposition and resize the
    /// dialog much like how Windows' own hotkey support moves and resizes windows across screens. This can be very useful for people who don't like
    /// the default position of certain windows, especially if they regularly use multiple monitors.
    /// </remarks>
    public class WindowHotKeyConnector
    {
        private readonly Window _window;
        private readonly WindowInteropHelper _windowHelper;

        /// <summary>
        /// When using arrow keys to move and resize the window, this is the number of units we use.
        /// </summary>
        private const double NumOfUnitsForNativeMoveAndResize = 11.0;

        /// <summary>
        /// When moving the right edge of a window to the right edge of a screen, it may be impossible to resize the window at that exact coordinates.
        /// At the same time, when moving the bottom edge of a window to the bottom edge of a screen, it may be impossible to resize the window at that exact coordinate.
        /// To address both concerns, the right and bottom edges of a screen are offset by the following number of units.
        /// </summary>
        private const int BoundsOffset = 1;

        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand MoveWindowLeftCommand =>
            new ConditionalRelayCommand(MoveWindowLeftExecute, WindowHotKeyCanExecute);

        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand MoveWindowUpCommand =>
            new ConditionalRelayCommand(MoveWindowUpExecute, WindowHotKeyCanExecute);
        
        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand MoveWindowRightCommand =>
            new ConditionalRelayCommand(MoveWindowRightExecute, WindowHotKeyCanExecute);
        
        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand MoveWindowDownCommand =>
            new ConditionalRelayCommand(MoveWindowDownExecute, WindowHotKeyCanExecute);
        
        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand ReduceWindowLeftCommand =>
            new ConditionalRelayCommand(ReduceWindowLeftExecute, WindowHotKeyCanExecute);
    
        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand ReduceWindowUpCommand =>
            new ConditionalRelayCommand(ReduceWindowUpExecute, WindowHotKeyCanExecute);

        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand ExtendWindowRightCommand =>
            new ConditionalRelayCommand(ExtendWindowRightExecute, WindowHotKeyCanExecute);

        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand ExtendWindowDownCommand =>
            new ConditionalRelayCommand(ExtendWindowDownExecute, WindowHotKeyCanExecute);

        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand RepositionWindowTopLeftCommand =>
            new ConditionalRelayCommand(RepositionWindowTopLeftExecute, WindowHotKeyCanExecute);

        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand RepositionWindowBottomRightCommand =>
            new ConditionalRelayCommand(RepositionWindowBottomRightExecute, WindowHotKeyCanExecute);

        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private ConditionalRelayCommand RepositionWindowNextScreenCommand =>
            new ConditionalRelayCommand(RepositionWindowNextScreenExecute, WindowHotKeyCanExecute);

        /// <summary>
        /// Accessible only after the connector for this Window is constructed via <see cref="Attach"/>.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, ConditionalRelayCommand> WindowHotKeyCommands =>
            new System.Collections.Generic.Dictionary<string, ConditionalRelayCommand>
                        {
                            {ConvertKeysToString(Key.Left, ModifierKeys.Control), MoveWindowLeftCommand},
                            {ConvertKeysToString(Key.Up, ModifierKeys.Control), MoveWindowUpCommand},
                            {ConvertKeysToString(Key.Right, ModifierKeys.Control), MoveWindowRightCommand},
                            {ConvertKeysToString(Key.Down, ModifierKeys.Control), MoveWindowDownCommand},
                            {ConvertKeysToString(Key.Left, ModifierKeys.Shift), ReduceWindowLeftCommand},
                            {ConvertKeysToString(Key.Up, ModifierKeys.Shift), ReduceWindowUpCommand},
                            {ConvertKeysToString(Key.Right, ModifierKeys.Shift), ExtendWindowRightCommand},
                            {ConvertKeysToString(Key.Down, ModifierKeys.Shift), ExtendWindowDownCommand},
                            {ConvertKeysToString(Key.Home, ModifierKeys.Control), RepositionWindowTopLeftCommand},
                            {ConvertKeysToString(Key.End, ModifierKeys.Control), RepositionWindowBottomRightCommand},
                            {ConvertKeysToString(Key.Tab, ModifierKeys.Control), RepositionWindowNextScreenCommand},
                        };

        /// <summary>
        /// Both converters produce invariant symbolic names, so the same chord always maps to the
        /// same dictionary key, e.g. "Left+Ctrl" for the Control plus Left arrow chord.
        /// </summary>
        private string ConvertKeysToString(Key key, ModifierKeys modifiers)
        {
            var keyConverter = new KeyConverter();
            var modifierKeysConverter = new ModifierKeysConverter();

            // Using the converter guarantees that keys with modifiers are recognized regardless of their order (i.e., the order in which the modifier keys are pressed),
            // so each key could be converted into a symbolic key, which can be used as a key in a dictionary.
            return keyConverter.ConvertToString(key) + "+" + modifierKeysConverter.ConvertToString(modifiers);
        }

        /// <summary>
        /// Attaches an instance of this class. Invalid window handle results in an exception.
        /// </summary>
        public static void Attach(Window window)
        {
            // This object is guaranteed to be constructed correctly; if it doesn't the method should fail here.
            new WindowHotKeyConnector(window);
        }

        /// <summary>
        /// The connector is kept alive only by the handlers it subscribes on the window, so it
        /// lives as long as those subscriptions do.
        /// </summary>
        private WindowHotKeyConnector(Window window)
        {
            _window = window;
            // The helper is read lazily in GetCurrentScreen, so the window handle only has to
            // exist by the time a hotkey fires, not at attach time.
            _windowHelper = new WindowInteropHelper(window);

            // PreviewKeyDown tunnels before focused controls see the key, so these chords win over
            // arrow or Tab handling in child controls when a command matches.
            _window.PreviewKeyDown += ExecutePressedHotKeyCommand;
            // Unsubscribing on Closed drops the only references to this connector, letting it and
            // its handlers be collected together with the window.
            _window.Closed += UnsubscribeFromWindowEvents;
        }

        /// <summary>
        /// Only exact chords match: Control plus Shift plus Left builds a different key and is
        /// passed through untouched.
        /// </summary>
        private void ExecutePressedHotKeyCommand(object sender, KeyEventArgs e)
        {
            try
            {
                ConditionalRelayCommand command;
                // The property builds a new dictionary and new commands on every key press, so
                // nothing is cached between presses.
                if (WindowHotKeyCommands.TryGetValue(ConvertKeysToString(e.Key, Keyboard.Modifiers), out command))
                {
                    // Execute is called without checking the can-execute condition here; whether a
                    // maximized or minimized window is moved depends on how
                    // ConditionalRelayCommand applies WindowHotKeyCanExecute.
                    command.Execute(null);

                    // Commands handled were handled by this event handler.
                    e.Handled = true;
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed so a bad screen or size value never escapes a
                // keyboard handler; e.Handled stays false, so the key still reaches child
                // controls.
                Logger.LogError(
                    $"Failed to execute hotkey command for Key:{e.Key} Modifier:{Keyboard.Modifiers}", ex);
            }
        }

        private void UnsubscribeFromWindowEvents(object sender, EventArgs e)
        {
            try
            {
                _window.PreviewKeyDown -= ExecutePressedHotKeyCommand;
                _window.Closed -= UnsubscribeFromWindowEvents;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Moving or resizing a maximized or minimized window would fight the window state, so
        /// commands apply only in the normal state.
        /// </summary>
        private bool WindowHotKeyCanExecute()
        {
            // Keep in mind that another possible check is window.IsActive; the window is always active
            // when the command is executed, because only then could the Preview command be hit.
            return _window.WindowState == WindowState.Normal;
        }

        /// <summary>
        /// Screen.FromHandle returns the monitor holding the largest part of the window, or the
        /// nearest one when the window is off-screen.
        /// </summary>
        private Screen GetCurrentScreen()
        {
            return Screen.FromHandle(_windowHelper.Handle);
        }

        /// <summary>
        /// Screen bounds are device pixels while window Top/Left/Width/Height are WPF units; the
        /// two agree only at 96 DPI.
        /// </summary>
        private double GetBottomOfScreen(Screen newScreen = null)
        {
            return (newScreen ?? GetCurrentScreen()).Bounds.Bottom - BoundsOffset;
        }

        /// <summary>
        /// With a 1080 high screen at 0 and a 300 high window, the bottommost top is 1080 - 1 - 300
        /// = 779.
        /// </summary>
        private double GetBottommostWindowTop(Screen newScreen = null)
        {
            return GetBottomOfScreen(newScreen) - _window.Height;
        }

        private double GetRightOfScreen(Screen newScreen = null)
        {
            return (newScreen ?? GetCurrentScreen()).Bounds.Right - BoundsOffset;
        }

        private double GetRightmostWindowLeft(Screen newScreen = null)
        {
            return GetRightOfScreen(newScreen) - _window.Width;
        }

        /// <summary>
        /// The optional screen lets the next-screen command reuse this placement on a screen other
        /// than the current one.
        /// </summary>
        private void RepositionWindowTopLeft(Screen newScreen = null)
        {
            var screen = newScreen ?? GetCurrentScreen();

            _window.Left = screen.Bounds.Left;
            _window.Top = screen.Bounds.Top;
        }

        private void RepositionWindowBottomRight(Screen newScreen = null)
        {
            var screen = newScreen ?? GetCurrentScreen();

            _window.Top = GetBottommostWindowTop(screen);
            _window.Left = GetRightmostWindowLeft(screen);
        }

        /// <summary>
        /// Clamping keeps the left edge from crossing the screen's left bound; from Left 5 a step
        /// of 11 stops at 0, not -6.
        /// </summary>
        private void MoveWindowLeftExecute()
        {
            var currentScreen = GetCurrentScreen();
            var left = _window.Left - NumOfUnitsForNativeMoveAndResize;
            _window.Left = Math.Max(left, currentScreen.Bounds.Left);
        }

        private void MoveWindowUpExecute()
        {
            var currentScreen = GetCurrentScreen();
            var top = _window.Top - NumOfUnitsForNativeMoveAndResize;
            _window.Top = Math.Max(top, currentScreen.Bounds.Top);
        }

        /// <summary>
        /// If the window is wider than the space left of the right bound, the limit can be below
        /// the current Left, and this command then moves the window left.
        /// </summary>
        private void MoveWindowRightExecute()
        {
            var rightMostWindowLeft = GetRightmostWindowLeft();
            var left = _window.Left + NumOfUnitsForNativeMoveAndResize;
            _window.Left = Math.Min(rightMostWindowLeft, left);
        }

        private void MoveWindowDownExecute()
        {
            var bottommostWindowTop = GetBottommostWindowTop();
            var top = _window.Top + NumOfUnitsForNativeMoveAndResize;
            _window.Top = Math.Min(bottommostWindowTop, top);
        }

        /// <summary>
        /// Shrinking keeps the left and top edges fixed and stops at MinWidth/MinHeight, which are
        /// 0 unless set on the window.
        /// </summary>
        private void ReduceWindowLeftExecute()
        {
            var width = _window.Width - NumOfUnitsForNativeMoveAndResize;
            _window.Width = Math.Max(width, _window.MinWidth);
        }

        private void ReduceWindowUpExecute()
        {
            var height = _window.Height - NumOfUnitsForNativeMoveAndResize;
            _window.Height = Math.Max(height, _window.MinHeight);
        }

        /// <summary>
        /// The right edge grows by 11 but never past the screen's right bound minus the offset;
        /// from Left 1600, Width 300 on a 1920 wide screen the width becomes 1919 - 1600 = 319.
        /// </summary>
        private void ExtendWindowRightExecute()
        {
            var screen = GetRightOfScreen();
            var width = _window.Width + NumOfUnitsForNativeMoveAndResize;

            // Instead of a suitable Math.Min, we need to do a conditional assignment.
            // Based in the behavior of Windows itself, we must not reposition the window.
            _window.Width = _window.Left + width <= screen ? width : screen - _window.Left;
        }

        /// <summary>
        /// A window already extending past the bottom bound gets a height smaller than before,
        /// since the height is set to bottom minus top.
        /// </summary>
        private void ExtendWindowDownExecute()
        {
            var screen = GetBottomOfScreen();
            var height = _window.Height + NumOfUnitsForNativeMoveAndResize;

            // Instead of a suitable Math.Min, we need to do a conditional assignment.
            // Based in the behavior of Windows itself, we must not reposition the window.
            _window.Height = _window.Top + height <= screen ? height : screen - _window.Top;
        }

        private void RepositionWindowTopLeftExecute()
        {
            RepositionWindowTopLeft();
        }

        private void RepositionWindowBottomRightExecute()
        {
            RepositionWindowBottomRight();
        }

        /// <summary>
        /// Cycles to the next entry of Screen.AllScreens, wrapping from the last screen back to the
        /// first.
        /// </summary>
        private void RepositionWindowNextScreenExecute()
        {
            var screens = Screen.AllScreens;
            if (screens.Length == 1) return; // Not sure how to test for no screens, so assume there's always at least one screen.

            // Handle the special cases.

            var currentScreen = GetCurrentScreen();
            // Array.IndexOf relies on Screen equality; if the current screen is not found the
            // index is -1 and the result is screen 0.
            var nextScreenIndex = (Array.IndexOf(screens, currentScreen) + 1) % screens.Length;
            var nextScreen = screens[nextScreenIndex];

            // A window snapped to a corner of the current screen is snapped to the same corner of
            // the next screen instead of keeping its offset.
            if (_window.Top == currentScreen.Bounds.Top && _window.Left == currentScreen.Bounds.Left)
            {
                RepositionWindowTopLeft(nextScreen);
                return;
            }

            // This compares against the current screen's bottom-right limit, the exact values
            // RepositionWindowBottomRight sets, so the double equality holds after that command.
            if (_window.Top == GetBottommostWindowTop() && _window.Left == GetRightmostWindowLeft())
            {
                RepositionWindowBottomRight(nextScreen);
                return;
            }

            // Planned behavior: if a window is on the first screen and not at the top/left bound,
            // when we go to the second screen, the window location is always reset. We need to
            // maintain the relative difference.

            // Because of Math.Min, this does not guarantee that the new bounds will retain the relative difference.

            var topDifference = _window.Top - currentScreen.Bounds.Top;
            // The offset from the screen's top-left is kept; a window 100 below the top of one
            // screen lands 100 below the top of the next, unless clamped.
            var newTop = nextScreen.Bounds.Top + topDifference;
            var bottommostWindowTop = GetBottommostWindowTop(nextScreen);

            // Only the bottom and right are clamped; a screen with smaller bounds can still leave
            // the window extending past them.
            _window.Top = Math.Min(bottommostWindowTop, newTop);

            var leftDifference = _window.Left - currentScreen.Bounds.Left;
            var newLeft = nextScreen.Bounds.Left + leftDifference;
            var rightmostWindowLeft = GetRightmostWindowLeft(nextScreen);

            _window.Left = Math.Min(rightmostWindowLeft, newLeft);
        }
    }
}
