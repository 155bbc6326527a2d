using BrataRex;
using EvtaTra.Utilities;
using System;
using System.Windows;
using System.Windows.Forms;

namespace EvtaTra.UIControls.VBCompatibleControls
{
    /// <summary>
    /// Allows WPF forms to track their position
    /// </summary>
    /// <seealso cref="BrataRex.SdiOfficeForm" />
    /// <seealso cref="EvtaTra.Utilities.Interfaces.ITrackable" />
    public class TrackedForm : SdiOfficeForm, ITrackable
    {
        /// <summary>
        /// Null until InitTrackedForm is called; then closing saves nothing.
        /// </summary>
        private TrackedPosition _trackedPos;  //represents persisted position.

        /// <summary>
        /// Inits the tracked form.
        /// </summary>
        /// <param name="trackedPos">The tracked position.</param>
        public void InitTrackedForm(TrackedPosition trackedPos)
        {
            _trackedPos = trackedPos;

            // The saved state is restored before the Closed handler is attached, so only a later
            // close saves the position.
            _trackedPos.RestoreFormState(this);

            FormClosed += TrackedForm_Closed;
        }

        /// <summary>
        /// Handles the Closed event of the TrackedForm control.
        /// </summary>
        private void TrackedForm_Closed(object sender, EventArgs e)
        {
            if (_trackedPos == null)
            {
                return;
            }
            try
            {
                _trackedPos.SaveFormState(this);

                // Detached only after a successful save; if saving throws, the handler stays
                // attached.
                FormClosed -= TrackedForm_Closed;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Sets the location of the the start up of the window.
        /// </summary>
        public void SetToDefaultStartUpLocation()
        {
            StartPosition = FormStartPosition.CenterScreen;
        }

        /// <summary>
        /// Gets the display location and size of the window as a Rect
        /// </summary>
        /// <returns></returns>
        public Rect GetDisplayRect()
        {
            return new Rect(Left, Top, Width, Height);
        }

        /// <summary>
        /// Sets Display rect from a Rect
        /// </summary>
        /// <param name="rect">The Rect.</param>
        public void SetDisplayRect(Rect rect)
        {
            // Manual start position is needed, or Windows Forms would override the restored Top
            // and Left on show.
            StartPosition = FormStartPosition.Manual;
            // Convert.ToInt32 rounds halves to even, so 10.5 becomes 10 and 11.5 becomes 12.
            Top = Convert.ToInt32(rect.Top);
            Left = Convert.ToInt32(rect.Left);
            Height = Convert.ToInt32(rect.Height);
            Width = Convert.ToInt32(rect.Width);
        }

        /// <summary>
        /// Gets the axis type in use by the window
        /// </summary>
        /// <returns>AxisUnit.</returns>
        public AxisUnit AxisUnitInUse()
        {
            // Windows Forms bounds are device pixels, unlike WPF device-independent units.
            return AxisUnit.Pixel;
        }
    }
}
