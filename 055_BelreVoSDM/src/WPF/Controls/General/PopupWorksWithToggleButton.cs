/*
 * A popup that changes how a left click is handled while it is open. It closes when Escape is
 * pressed, and it moves keyboard focus into its content when it opens. Each left press first
 * records whether the popup was open and then lets the base class act. Whether that press closed
 * the popup decides how the matching release is treated.
 */
using System;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class PopupWorksWithToggleButton : Popup
    {
        /// <summary>
        /// Set by any left press that leaves the popup open. The next release clears it and skips
        /// the base handling for that release.
        /// </summary>
        private bool _shouldIgnoreNextMouseUp;

        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            var isOpen = IsOpen;
            base.OnPreviewMouseLeftButtonDown(e);
            // If the base handler closed the popup during this press, marking the press handled
            // stops it from being routed on to whatever lies under the pointer.
            if (isOpen && !IsOpen)
            {
                e.Handled = true;
            }
            else
            {
                _shouldIgnoreNextMouseUp = true;
            }
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            if (_shouldIgnoreNextMouseUp)
            {
                _shouldIgnoreNextMouseUp = false;
            }
            else
            {
                base.OnPreviewMouseLeftButtonUp(e);
            }
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            if (e.Key == Key.Escape)
            {
                IsOpen = false;
            }
        }

        protected override void OnOpened(EventArgs e)
        {
            base.OnOpened(e);
            // Asks the child to move focus to the next element, so the keyboard lands inside the
            // popup. Child must be set by the time the popup opens.
            Child.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
        }

        public PopupWorksWithToggleButton()
        {
        }
    }
}
