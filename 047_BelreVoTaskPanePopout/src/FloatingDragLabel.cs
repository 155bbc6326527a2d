/*
 * Lets the user drag the floating window that its manager owns. On mouse down it records how far
 * the pointer is from the container's top-left corner. On each mouse move while dragging, it
 * converts the pointer to screen coordinates and places the container so that distance stays the
 * same. On mouse up it stops dragging and, if the container moved, copies its location into the
 * manager's FloatLocation. Errors during down and move are logged, not rethrown.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using System;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace BelreVo.TaskPane.Popout
{
    public class FloatingDragLabel : Label
    {
        #region Fields

        protected FloatingControlManager WindowManager { get; set; }
        protected int OffsetX { get; set; }
        protected int OffsetY { get; set; }
        protected bool Dragging { get; set; }
        protected bool _locationChanged;
        #endregion


        public FloatingDragLabel(FloatingControlManager windowManager)
        {
            WindowManager = windowManager;
            OffsetX = 0;
            OffsetY = 0;
            Dragging = false;
            MouseDown += DragLabelMouseDown;
            MouseMove += DragLabelMouseMove;
            MouseUp += DragLabelMouseUp;
        }

        private void DragLabelMouseUp(Object sender, MouseEventArgs e) {
            Dragging = false;
            // The location is saved only after at least one move, so a plain click does not
            // rewrite the stored position.
            if (_locationChanged) {
                TPLogger.Debug("Saving new container location");
                WindowManager.FloatLocation = WindowManager.Container.Location;
                _locationChanged = false;
            }
        }

        protected virtual void DragLabelMouseMove(Object sender, MouseEventArgs e)
        {
            try
            {
                if (!Dragging)
                    return;
                var form = WindowManager.Container;

                var pt = e.Location;
                // e.Location is relative to this label, but the container's Location is in screen
                // coordinates, so the point is converted before the offset is subtracted.
                WinApi.ClientToScreen(Handle, ref pt);

                pt.X -= OffsetX;
                pt.Y -= OffsetY;
                form.Location = pt;
                _locationChanged = true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected virtual void DragLabelMouseDown(Object sender, MouseEventArgs e)
        {
            try
            {
                Dragging = true;
                var form = WindowManager.Container;
                var thisBounds = WinApi.GetWindowRect(Handle);
                var formBounds = WinApi.GetWindowRect(form.Handle);

                // The offset is the label's screen edge minus the container's screen edge, plus
                // the click position inside the label. Example: label left 110, container left
                // 100, click at X 5 gives OffsetX 15.
                OffsetX = thisBounds.Left - formBounds.Left + e.X;
                OffsetY = thisBounds.Top - formBounds.Top + e.Y;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
       }
    }
}
