/*
 * Shows an owner-sized modal window that runs a background job and closes itself when the job
 * ends. Callers subscribe to DoWork and RunWorkerCompleted and then call RunWorker, which shows
 * the dialog. The first activation of the dialog starts the worker, and the dialog forwards the
 * worker's events to the caller's subscribers.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Interop;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib.Controls
{
    public partial class ModalDialogWorker : ModalDialog
    {
        public ModalDialogWorker()
        {
            try
            {
                this.InitializeComponent();

                // Make the window NOT ALT+TAB-able since it is a worker dialog that's not meant to generate any 
                // data and users should NEVER NEVER click OK/Cancel on the window
                this.ShowInTaskbar = false;
                // Work is started on activation rather than in RunWorker because ShowModalDialog
                // is only called at the end of RunWorker, after which the window exists and has a
                // handle.
                this.Activated += this.FendemexModalDialogParentActivated;
            }
            catch (Exception e) { TPLogger.Error(e); }
        }

        public event DoWorkEventHandler DoWork;
        public event RunWorkerCompletedEventHandler RunWorkerCompleted;

        public void RunWorker()
        {
            this.RunWorker(AppDependentObjectFactory.AppHandle);
        }

        public void RunWorker(IntPtr owner)
        {
            WindowInteropHelper helper = new WindowInteropHelper(this);
            helper.Owner = owner;
            WinApi.RECT rect = new WinApi.RECT();
            // If the owner's rectangle cannot be read, the dialog keeps its XAML size.
            if (WinApi.GetWindowRect(owner, ref rect) == true)
            {
                this.Width = rect.Width;
                this.Height = rect.Height;
            }
            this.ShowModalDialog();
        }

        private void FendemexModalDialogParentActivated(object sender, EventArgs eventArgs)
        {
            try
            {
                // Unsubscribing first means later activations, such as the user switching back to
                // the window, do not start a second worker.
                this.Activated -= this.FendemexModalDialogParentActivated;
                ContextCheckingBackgroundWorker backgroundWorker = new ContextCheckingBackgroundWorker();
                backgroundWorker.DoWork += this.OnDoWork;
                backgroundWorker.RunWorkerCompleted += this.OnRunWorkerCompleted;

                WindowInteropHelper helper = new WindowInteropHelper(this);
                // The dialog's own window handle becomes the worker argument, so DoWork
                // subscribers can read it from eventArgs.Argument.
                backgroundWorker.RunWorkerAsync(helper.Handle);
            }
            catch (Exception e) { TPLogger.Error(e); }
        }

        /// <summary>
        /// Exceptions from DoWork subscribers are logged here and rethrown to the worker, which
        /// reports them to RunWorkerCompleted subscribers in the completion args' Error.
        /// </summary>
        private void OnDoWork(object sender, DoWorkEventArgs eventArgs)
        {
            try
            {
                if (this.DoWork != null)
                {
                    this.DoWork(sender, eventArgs);
                }
            }
            catch (Exception e) { TPLogger.Error(e); throw; }
        }

        private void OnRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs eventArgs)
        {
            try
            {
                // The dialog is closed before subscribers run, so completion handlers always see
                // it already gone, including when Error or Cancelled is set.
                this.Close();
                if (this.RunWorkerCompleted != null)
                {
                    this.RunWorkerCompleted(sender, eventArgs);
                }
            }
            catch (Exception e) { TPLogger.Error(e); }
        }
    }
}
