/*
 * Popup that opens when its Master element is hovered or gains keyboard focus, and closes when the
 * pointer or focus leaves both the master and the popup. It records what opened it, so only the
 * matching kind of leave closes it. Popups sharing a Group name are listed in a static registry,
 * and opening one closes any other open member of its group. A popup opened by the mouse hands
 * keyboard focus back on close to the element that held it at opening.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    public class SlavePopup : Popup
    {
        #region Dependency Properties

        /// <summary>
        /// Changing Master moves every event handler from the previous master to the new one.
        /// </summary>
        public static readonly DependencyProperty MasterProperty = DependencyProperty.Register(
            "Master", typeof (UIElement), typeof (SlavePopup),
            new PropertyMetadata(null, MasterPropertyChangedCallback));

        /// <summary>
        /// Setting a non-empty Group adds the popup to the shared list for that name.
        /// </summary>
        public static readonly DependencyProperty GroupProperty = DependencyProperty.Register(
            "Group", typeof (string), typeof (SlavePopup),
            new PropertyMetadata(null, GroupPropertyChangedCallback));

        /// <summary>
        /// When true, the Left and Right keys on the master move focus into the popup content.
        /// </summary>
        public static readonly DependencyProperty MoveFocusOnLeftRightKeysProperty =
            DependencyProperty.Register("MoveFocusOnLeftRightKeys", typeof (bool), typeof (SlavePopup),
                new PropertyMetadata(false));

        #endregion

        /// <summary>
        /// Shared by all instances and keyed by group name; each list is created on first use.
        /// </summary>
        private static readonly Dictionary<string, List<SlavePopup>> _registry = new Dictionary<string, List<SlavePopup>>();
        private FocusType _focusType;
        /// <summary>
        /// The element that has keyboard focus right after opening.
        /// </summary>
        private IInputElement _previousFocusedElement;

        /// <summary>
        /// Calls vanish from the build unless DEBUG_SLAVE_POPUP is defined.
        /// </summary>
        [Conditional("DEBUG_SLAVE_POPUP")]
        private void PrintDebugInfo(string message)
        {
            TPLogger.Info(message);
        }

        public UIElement Master
        {
            get { return (UIElement) GetValue(MasterProperty); }
            set { SetValue(MasterProperty, value); }
        }

        /// <summary>
        /// The master whose events are currently hooked, so that a later change can unhook them.
        /// </summary>
        private UIElement PreviousMaster { get; set; }

        private static void MasterPropertyChangedCallback(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                var popup = obj as SlavePopup;
                if (popup != null)
                    popup.RegisterEvents();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public string Group
        {
            get { return (string) GetValue(GroupProperty); }
            set { SetValue(GroupProperty, value); }
        }

        private static void GroupPropertyChangedCallback(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                var popup = obj as SlavePopup;
                if (popup == null || string.IsNullOrEmpty(popup.Group))
                    return;

                if (!_registry.ContainsKey(popup.Group))
                {
                    _registry.Add(popup.Group, new List<SlavePopup>());
                }

                _registry[popup.Group].Add(popup);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public bool MoveFocusOnLeftRightKeys
        {
            get { return (bool) GetValue(MoveFocusOnLeftRightKeysProperty); }
            set { SetValue(MoveFocusOnLeftRightKeysProperty, value); }
        }


        private void RegisterEvents()
        {
            try
            {
                // Unhooking first keeps the old master, and the popup's own MouseLeave, from
                // firing handlers twice.
                if (PreviousMaster != null)
                {
                    PreviousMaster.MouseEnter -= Master_MouseEnter;
                    MouseLeave -= OnMouseLeave;
                    PreviousMaster.MouseLeave -= OnMouseLeave;
                    PreviousMaster.GotKeyboardFocus -= Master_GotKeyboardFocus;
                    PreviousMaster.LostKeyboardFocus -= Master_LostKeyboardFocus;
                    PreviousMaster.PreviewKeyDown -= Master_PreviewKeyDown;
                }

                Master.MouseEnter += Master_MouseEnter;
                // The popup and the master share OnMouseLeave, so leaving either one checks
                // whether the pointer is over neither.
                MouseLeave += OnMouseLeave;
                Master.MouseLeave += OnMouseLeave;
                Master.GotKeyboardFocus += Master_GotKeyboardFocus;
                Master.LostKeyboardFocus += Master_LostKeyboardFocus;
                Master.PreviewKeyDown += Master_PreviewKeyDown;
                PreviousMaster = Master;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void Master_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (MoveFocusOnLeftRightKeys)
            {
                if (e.Key == Key.Left || e.Key == Key.Right)
                {
                    // The key is handled even when the content can't take focus, so the arrows
                    // never reach the master.
                    if (Child.Focusable)
                    {
                        Child.Focus();
                    }
                    e.Handled = true;
                }
            }
        }

        private void Master_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                // An open popup keeps its original FocusType, so a popup opened by hover and then
                // tabbed into stays mouse-driven.
                if (IsOpen)
                    return;

                OpenPopup(FocusType.Keyboard);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void Master_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                if (!IsOpen)
                    return;

                // Only a keyboard-opened popup closes on focus loss, and only when focus is in
                // neither the master nor the popup; a null master always closes it.
                if (Master == null ||
                    (_focusType == FocusType.Keyboard && !Master.IsKeyboardFocusWithin && !IsKeyboardFocusWithin))
                {
                    ClosePopup();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void Master_MouseEnter(object sender, MouseEventArgs e)
        {
            try
            {
                if (IsOpen)
                    return;

                OpenPopup(FocusType.Mouse);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void OnMouseLeave(object sender, MouseEventArgs e)
        {
            try
            {
                if (!IsOpen)
                    return;

                // This mirrors the keyboard rule: a mouse-opened popup closes only once the
                // pointer is over neither element.
                if (Master == null || (_focusType == FocusType.Mouse && !Master.IsMouseOver && !IsMouseOver))
                    ClosePopup();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void OpenPopup(FocusType focusType)
        {
            // Only one popup per group stays open, so its siblings are closed first.
            if (!string.IsNullOrEmpty(Group) && _registry.ContainsKey(Group))
            {
                foreach (var openPopup in _registry[Group])
                {
                    if (openPopup != this && openPopup.IsOpen)
                    {
                        openPopup.ClosePopup();
                    }
                }
            }
            _focusType = focusType;
            IsOpen = true;
            // Captured after opening, for ClosePopup to restore when the popup was opened by the
            // mouse.
            _previousFocusedElement = Keyboard.FocusedElement;
        }

        private void ClosePopup()
        {
            // Only mouse-opened popups restore focus, and the stored element is cleared after use.
            if (_focusType == FocusType.Mouse &&
                _previousFocusedElement != null)
            {
                Keyboard.Focus(_previousFocusedElement);
                _previousFocusedElement = null;
            }
            IsOpen = false;
            _focusType = FocusType.Neither;
        }

        /// <summary>
        /// Records what opened the popup, mouse hover or keyboard focus, and holds Neither while it
        /// is closed.
        /// </summary>
        private enum FocusType
        {
            Neither,
            Mouse,
            Keyboard
        }
    }
}
