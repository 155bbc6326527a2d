/*
 * Hosts the WPF panes control inside a Windows Forms form created by Load, and passes the form's
 * activation and deactivation to the base class handlers. A close by the user is cancelled so the
 * form stays alive and can be shown again. Visibility maps to Show and Hide, and focus is set or
 * tested through the form's window handle. Load must run before the other members, as they use
 * FormContainer, and Dispose unhooks the three handlers before disposing the form.
 */
using BelreVo.Utilities.Atlas;
using System;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Popout;

namespace BelreVo.TaskPane.Manager
{
    public abstract class WinFormContainer : ContainerBase
    {
        public System.Windows.Forms.Form FormContainer { get; set; }

        public WinFormContainer(PanesControl panesControl) : base(panesControl) { }

        public override void Load()
        {
            WinformHost winFormHost = new WinformHost();
            winFormHost.HostWPF(this.PanesControl);

            winFormHost.Activated += winFormHost_Activated;
            winFormHost.Deactivate += winFormHost_Deactivate;
            winFormHost.FormClosing += this.winFormHost_Close;

            FormContainer = winFormHost;
        }

        private void winFormHost_Activated(object sender, EventArgs e)
        {
            try
            {
                OnActivation();
            }
            catch (Exception ex)
            {
                // Exceptions from activation handling are logged here, so they do not escape a
                // Windows Forms event handler.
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

        private void winFormHost_Close(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            try
            {
                // Other close reasons, such as a Windows shutdown, are allowed through.
                if (e.CloseReason == System.Windows.Forms.CloseReason.UserClosing)
                {
                    //don't actually close, just hide. It's important that this form stays open
                    //otherwise there are issues showing/hiding panes later.
                    e.Cancel = true;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex.Message);
            }
        }

        public override bool Visible
        {
            get
            {
                return FormContainer.Visible;
            }

            set
            {
                if (FormContainer != null && FormContainer.Visible != value)
                {
                    if (value)
                    {
                        FormContainer.Show();
                    }
                    else
                    {
                        FormContainer.Hide();
                    }
                }
            }
        }

        public override void TakeFocus()
        {
            try
            {
                // Focus is only requested while the form is shown.
                if (Visible)
                {
                    WinApi.SetFocus(FormContainer.Handle);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public override bool HasFocus()
        {
            return FormContainer.Handle == WinApi.GetForegroundWindow();
        }

        /// <summary>
        /// Handlers are removed before the form is disposed, so no further events reach this
        /// container.
        /// </summary>
        public override void Dispose()
        {
            if (FormContainer != null)
            {
                FormContainer.Activated -= winFormHost_Activated;
                FormContainer.Deactivate -= winFormHost_Deactivate;
                FormContainer.FormClosing -= this.winFormHost_Close;

                FormContainer.Dispose();
            }
            base.Dispose();
        }
    }
}
