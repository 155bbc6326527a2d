/*
 * Makes a plain control work as a drag handle for the SdmMainWindow that TryFindParent returns. A
 * left press starts DragMove on that window, and a double-click calls the window's
 * ToggleWindowState. A press also sets a flag and records the press point in screen coordinates. A
 * later move with the left button still down, at any other point, restores the window to Normal,
 * starts DragMove again and clears the flag. Releasing the left button also clears the flag, so
 * only the first real move after a press takes the restore path.
 */
using System.Windows;
using System.Windows.Input;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class DragToMoveParentWindowControl : System.Windows.Controls.Control
    {
        #region Private Members

        /// <summary>
        /// Stored in screen coordinates, so the comparison in OnMouseMove is not thrown off by the
        /// control moving along with the window.
        /// </summary>
        private Point _lastRecordedMouseDownPosition;
        private bool _shouldTrackMove;

        #endregion

        #region Overrides

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);

            if (e.ChangedButton != MouseButton.Left)
            {
                return;
            }

            var windowParent = this.TryFindParent<SdmMainWindow>();
            if (windowParent == null)
            {
                Logger.LogError("Failed to obtain parent window object");
                return;
            }

            _lastRecordedMouseDownPosition = PointToScreen(Mouse.GetPosition(this));
            _shouldTrackMove = true;
            windowParent.DragMove();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (!_shouldTrackMove)
            {
                return;
            }

            if (Mouse.LeftButton != MouseButtonState.Pressed)
            {
                return;
            }

            var currentMousePosition = PointToScreen(Mouse.GetPosition(this));
            // Points are compared for exact equality, so any shift, even from (100, 40) to (100.5,
            // 40), counts as a move.
            if (currentMousePosition.Equals(_lastRecordedMouseDownPosition))
            {
                return;
            }

            var windowParent = this.TryFindParent<SdmMainWindow>();
            if (windowParent == null)
            {
                Logger.LogError("Failed to obtain parent window object");
                return;
            }

            windowParent.WindowState = WindowState.Normal;
            windowParent.DragMove();
            _shouldTrackMove = false;
        }

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            _shouldTrackMove = false;
        }

        protected override void OnMouseDoubleClick(MouseButtonEventArgs e)
        {
            base.OnMouseDoubleClick(e);

            var windowParent = this.TryFindParent<SdmMainWindow>();
            if (windowParent == null)
            {
                Logger.LogError("Failed to obtain parent window object");
                return;
            }

            windowParent.ToggleWindowState();
        }

        #endregion
    }
}
