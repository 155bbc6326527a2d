using System;
using System.Windows.Forms;
using EvtaTra.UIControls;
using EvtaTra.Utilities;

namespace BrataRex
{
    /// <summary>
    /// The Windows Forms counterpart of <see cref="SdiOfficeWindow"/>: a form that runs an
    /// <see cref="SdiModalMonitor"/> while it is shown as a modal dialog.
    /// </summary>
    public class SdiOfficeForm : Form, ISdiModal
    {
        private SdiModalMonitor _monitor;

        IntPtr ISdiModal.HWnd => Handle;

        /// <summary>
        /// Runs the action later on the form's thread; exceptions are logged, not thrown across the
        /// OLE boundary.
        /// </summary>
        void ISdiModal.RunAsyncInHostContext(Action action)
        {
            if (IsHandleCreated)
            {
                BeginInvoke(new Action(() =>
                {
                    try
                    {
                        action();
                    }
                    catch (Exception ex)
                    {
                        Logger.LogError(ex);
                    }
                }));
            }
        }

        bool ISdiModal.IsDisplayed()
        {
            return IsHandleCreated && Visible;
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            if (Modal)
            {
                try
                {
                    _monitor = new SdiModalMonitor(this);
                    _monitor.Start();
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }
            }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            _monitor?.Stop();
            _monitor = null;
            base.OnFormClosed(e);
        }
    }
}
