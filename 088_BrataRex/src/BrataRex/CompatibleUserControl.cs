using System;
using System.Windows.Controls;
using EvtaTra.Utilities;

namespace BrataRex
{
    /// <summary>
    /// Lets hosted WPF content ask its host to close, hide or show it without holding a reference
    /// to the host.
    /// </summary>
    public class CompatibleUserControl : UserControl
    {
        /// <summary>
        /// Fires when this user control should close it's host.
        /// </summary>
        public event EventHandler ShouldCloseEvent;

        /// <summary>
        /// Fires the "should close" event.
        /// </summary>
        protected void NotifyShouldClose()
        {
            // Nothing happens when no host has subscribed.
            ShouldCloseEvent?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Fires when this user control should hide it's host.
        /// </summary>
        public event EventHandler ShouldHideEvent;
        
        /// <summary>
        /// Fires the "should hide" event.
        /// </summary>
        protected void NotifyShouldHide()
        {
            ShouldHideEvent?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Fires when this user control should show it's host.
        /// </summary>
        public event EventHandler ShouldShowEvent;
        
        /// <summary>
        /// Fires the "should show" event.
        /// </summary>
        protected void NotifyShouldShow()
        {
            ShouldShowEvent?.Invoke(this, EventArgs.Empty);
        }
    }
}
