using System;
using System.Windows.Forms;
using System.Windows.Interop;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// This monitors the focus for the host app. Hook the <seealso cref="OnFocusChange"/> event to 
    /// recieve notification when the focus changes. 
    /// </summary>
    public class FocusMonitor
    {
        private FocusHolder _focus;          // Represents whether Word or the Task Pane has focus
        private Form _tpForm;                // The main form in the Task Pane.

        /// <summary>
        /// Provides change notification when focus switches back and forth between
        /// the host app (Excel) and the Task Pane.
        /// </summary>
        public event FocusChangeHandler OnFocusChange;

        public FocusMonitor()
        {
            // Throws when no hosting form is set yet, so this object can only be created after
            // Globals.HostingForm is assigned.
            FocusMonitorCore(Globals.HostingForm);
        }

        private void FocusMonitorCore(Form taskPaneForm)
        {
            if (taskPaneForm == null)
                throw new ArgumentNullException("taskPaneForm", "FocusMonitor needs an instance of a Task Pane form to be created.");

            _tpForm = taskPaneForm;
            // Focus is inferred from the form's activation: activated means the pane has it,
            // deactivated means the host app.
            _tpForm.Activated += tpForm_Activated;
            _tpForm.Deactivate += tpForm_Deactivate;
        }

        public FocusHolder Focus
        {
            get { return _focus; }
            set
            {
                // Notifies only on a real change, so repeated activations of the same side raise
                // no event.
                if (_focus != value)
                {
                    _focus = value;

                    if (OnFocusChange != null)
                        OnFocusChange(this, new EventArgs());
                }
            }
        }

        public bool TaskPaneHasFocus { get { return this.Focus == FocusHolder.TaskPane; } }
        public bool AppHasFocus { get { return this.Focus == FocusHolder.HostApp; } }

        private void tpForm_Deactivate(object sender, EventArgs e)
        {
            this.Focus = FocusHolder.HostApp;
        }

        private void tpForm_Activated(object sender, EventArgs e)
        {
            this.Focus = FocusHolder.TaskPane;
        }

        /// <summary>
        /// Moves focus to the Task Pane
        /// </summary>
        public void TakeFocus()
        {
            // Only moves focus; the Focus property follows later, through the form's Activated
            // event.
            if (_tpForm != null)
                WinApi.SetFocus(_tpForm.Handle);
        }

        /// <summary>
        /// Moves focus to the hosting form
        /// </summary>
        public static void SetFocusOnForm()
        {
            WinApi.SetFocus(Globals.HostingForm.Handle);
        }
    }
}
