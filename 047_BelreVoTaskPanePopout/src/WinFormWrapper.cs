/*
 * Hosts a WPF user control in a Windows Forms window and raises the window's activation and
 * deactivation as this wrapper's own events. Load creates that window, so it must run before the
 * Visible getter, TakeFocus or HasFocus are used. A close started by the user is cancelled, so the
 * window is hidden or disposed only by code. Dispose removes the three handlers and disposes the
 * form.
 */
using System;
using System.Windows.Controls;
using System.Windows.Forms;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using WinForm = System.Windows.Forms.Form;

namespace BelreVo.TaskPane.Popout
{
    public class WinFormWrapper : IDisposable
    {
        public WinFormWrapper(System.Windows.Controls.UserControl control)
        {
            Control = control;
        }

        public System.Windows.Controls.UserControl Control { get; set; }

        public Form FormContainer { get; set; }

        public event EventHandler Activated;

        public event EventHandler Deactivated;


        /// <summary>
        /// Each call builds a new host, and constructing it also registers that form as
        /// Globals.HostingForm.
        /// </summary>
        public void Load()
        {
            var host = new WinformHost();
            host.HostWPF(Control);
            host.Activated += winFormHost_Activated;
            host.Deactivate += winFormHost_Deactivate;
            host.FormClosing += winFormHost_Close;

            FormContainer = host;
        }

        /// <summary>
        /// Exceptions from subscribers are caught and only their message is logged, so they do not
        /// escape into the form's event dispatch.
        /// </summary>
        private void winFormHost_Activated(object sender, EventArgs e)
        {
            try
            {
                OnActivation();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex.Message);
            }
        }

        private void winFormHost_Deactivate(object sender, EventArgs e)
        {
            try
            {
                OnDeactivation();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex.Message);
            }
        }

        private void winFormHost_Close(object sender, FormClosingEventArgs e)
        {
            try
            {
               // Other close reasons, such as Windows shutting down or the owner form closing, are
               // allowed through.
               if (e.CloseReason == CloseReason.UserClosing) { e.Cancel = true; /* Do not permit users to close the form */ }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex.Message);
            }
        }

        public bool Visible
        {
            get
            {
                return FormContainer.Visible;
            }
            set
            {
                // Does nothing before Load has created the form or when the state already matches.
                if (FormContainer != null && FormContainer.Visible != value)
                {
                    if (value)
                        FormContainer.Show();
                    else
                        FormContainer.Hide();
                }
            }
        }

        public void TakeFocus()
        {
            try
            {
                // Focus is requested only for a visible form; errors are logged rather than
                // thrown.
                if (Visible)
                {
                    WinApi.SetFocus(FormContainer.Handle);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public bool HasFocus()
        {
            // True only when this form itself is the foreground window; another window in front,
            // even an owned dialog, gives false.
            return FormContainer.Handle == WinApi.GetForegroundWindow();
        }

        public void Dispose()
        {
            if (FormContainer != null)
            {
                // Handlers are removed before disposing, so the form no longer holds delegates
                // that point to this wrapper.
                FormContainer.Activated -= winFormHost_Activated;
                FormContainer.Deactivate -= winFormHost_Deactivate;
                FormContainer.FormClosing -= winFormHost_Close;

                FormContainer.Dispose();
            }
        }

        /// <summary>
        /// The wrapper, not the form, is passed as the sender.
        /// </summary>
        protected void OnActivation()
        {
            if (Activated != null)
                Activated(this, EventArgs.Empty);
        }

        protected void OnDeactivation()
        {
            if (Deactivated != null)
                Deactivated(this, EventArgs.Empty);
        }
    }
}
