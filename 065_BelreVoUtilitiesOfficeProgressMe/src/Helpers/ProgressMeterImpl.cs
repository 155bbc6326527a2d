/*
 * Runs the progress window on its own STA thread with its own WPF dispatcher, so the calling
 * thread can keep working and push updates. SetParameters stores the initial values, and Show then
 * starts the thread. That thread builds the view model and window, releases the waiting caller,
 * shows the window and pumps the dispatcher until the window closes. Every setter and the Canceled
 * query are sent to that dispatcher through DispatchedPropertyAccessor, and the view model turning
 * Canceled to true is passed on as OnCancelled. Close and Dispose close the window on its own
 * thread, and its Closed handler then shuts the dispatcher down, which ends the thread.
 */
using System;
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Interop;
using System.Windows.Threading;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.OfficeProgressMeter.View;
using BelreVo.Utilities.OfficeProgressMeter.ViewModel;
using Window = System.Windows.Window;

namespace BelreVo.Utilities.OfficeProgressMeter.Helpers
{
    /// <summary>
    /// Interface for defining the implementation of a progress meter
    /// </summary>
    internal interface IProgressMeterImpl : IDisposable
    {
        void Title(string title);

        void Status(string status);

        void Progress(byte progress);

        void Indeterminate(bool indeterminate);

        void AddWarning(string warning);

        bool Canceled();
        
        void Show();

        void Close();

        void SetParameters(string title, string status, bool indeterminate, int ownerHwnd, bool cancelable);

        event EventHandler<EventArgs> OnCancelled;
    }

    /// <summary>
    /// Interface / implementation  for WPF Window 
    /// </summary>
    internal sealed class ProgressMeterWindowImpl : IProgressMeterImpl
    {
        /// <summary>
        /// Native handle of the caller's window, stored as an int and made the window's owner in
        /// CreateProgressMeter.
        /// </summary>
        private int _owner;
        private string _title;
        private string _status;
        private bool _indeterminate;
        private bool _cancelable;

        /// <summary>
        /// Set on the meter thread only after the window is shown, so it stays IntPtr.Zero until
        /// then.
        /// </summary>
        public IntPtr WindowHandle { get; private set; }

        private bool _disposed;

        private Window _progressMeterWindow;
        private ProgressMeterViewModel _viewModel;

        public event EventHandler<EventArgs> OnCancelled;

        /// <summary>
        /// Needs Show to have run first, because the window, and with it this dispatcher, is
        /// created on the meter thread.
        /// </summary>
        private Dispatcher ProgressMeterDispatcher => _progressMeterWindow.Dispatcher;

        public void Progress(byte progress)
        {
            // The caller blocks until the meter thread has written the value to the view model,
            // which raises PropertyChanged on that thread.
            DispatchedPropertyAccessor.TrySetProperty(ProgressMeterDispatcher, newProgress => _viewModel.Progress = newProgress, progress);
        }

        public void Status(string status)
        {
            DispatchedPropertyAccessor.TrySetProperty(ProgressMeterDispatcher, newStatus => _viewModel.Status = newStatus, status);
        }

        public void Indeterminate(bool indeterminate)
        {
            DispatchedPropertyAccessor.TrySetProperty(ProgressMeterDispatcher, newIndeterminate => _viewModel.Indeterminate = newIndeterminate, indeterminate);
        }

        public void Title(string title)
        {
            DispatchedPropertyAccessor.TrySetProperty(ProgressMeterDispatcher, newTitle => _viewModel.Title = newTitle, title);
        }

        public void AddWarning(string warning)
        {
            DispatchedPropertyAccessor.TrySetProperty(ProgressMeterDispatcher, newWarning => _viewModel.AddWarning(newWarning), warning);
        }

        public bool Canceled()
        {
            // Returns false when the read fails, so a window that cannot be reached counts as not
            // canceled.
            return DispatchedPropertyAccessor.TryGetProperty(ProgressMeterDispatcher, () => _viewModel.Canceled);
        }

        private event EventHandler ProgressMeterClosed
        {
            add => _progressMeterWindow.Closed += value;
            remove => _progressMeterWindow.Closed -= value;
        }

        private void CloseProgressMeter()
        {
            _progressMeterWindow.Close();
        }

        /// <summary>
        /// Only stores the values; the thread started by the next Show reads them when it builds
        /// the window.
        /// </summary>
        public void SetParameters(string title, string status, bool indeterminate, int ownerHwnd, bool cancelable)
        {
            _title = title;
            _status = status;
            _indeterminate = indeterminate;
            _cancelable = cancelable;
            _owner = ownerHwnd;
        }

        /// <summary>
        /// Runs on the meter thread, so the window and its dispatcher belong to that thread; Owner
        /// set through WindowInteropHelper ties the window to the caller's native window by its
        /// handle.
        /// </summary>
        private void CreateProgressMeter(string title, string status, bool indeterminate, bool cancelable, int ownerHwnd)
        {
            _viewModel = new ProgressMeterViewModel(cancelable)
            {
                Title = title,
                Status = status,
                Indeterminate = indeterminate
            };

            _progressMeterWindow = new ProgressMeterWindow
            {
                DataContext = _viewModel
            };

            WindowInteropHelper helper = new WindowInteropHelper(_progressMeterWindow) { Owner = new IntPtr(ownerHwnd) };

            _progressMeterWindow.Closing += WinApi.SetOwnerAsForegroundOnClosing;

            _viewModel.PropertyChanged += ViewModel_PropertyChanged;
        }

        /// <summary>
        /// Reacts only when Canceled becomes true; because the view model raises Canceled only on a
        /// real change, OnCancelled fires at most once per view model, on the meter thread.
        /// </summary>
        private void ViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(ProgressMeterViewModel.Canceled) && _viewModel.Canceled)
            {
                OnCancelled?.Invoke(this, EventArgs.Empty);
            }
        }

        private void ShowProgressMeter()
        {
            // Runs after the caller has been released, so WindowHandle may still be zero when Show
            // returns.
            _progressMeterWindow.Show();

            var wih = new WindowInteropHelper(_progressMeterWindow);

            WinApi.SetForegroundWindow(wih.Handle);
            WindowHandle = wih.Handle;
        }

        public void Show()
        {
            // A failure to create the thread is logged and not rethrown.
            try
            {
                StartNewProgressMeterWindow();
            }
            catch (Exception e)
            {
                Log.Warn("Unable to create Progress Meter thread:", e);
            }
        }

        private void StartNewProgressMeterWindow()
        {
            // Lets the caller block until the new thread has set up the view model and window.
            var threadStartedEvent = new AutoResetEvent(false);

            var backgroundThread = new Thread(() =>
            {
                try
                {
                    // Gives code on this thread a synchronization context that posts back to this
                    // dispatcher.
                    SynchronizationContext.SetSynchronizationContext(new DispatcherSynchronizationContext(Dispatcher.CurrentDispatcher));

                    // Handle exceptions on dispatcher thread
                    Dispatcher.CurrentDispatcher.UnhandledException += delegate (object sender, DispatcherUnhandledExceptionEventArgs args)
                    {
                        Log.Error("Error in progress meter thread", args.Exception.GetBaseException());
                        // Shutting down the dispatcher ends Dispatcher.Run and so the thread, and
                        // marking the exception handled stops it from being treated as unhandled.
                        Dispatcher.CurrentDispatcher.BeginInvokeShutdown(DispatcherPriority.Background);
                        args.Handled = true;
                    };

                    // Uses the values stored by SetParameters, so SetParameters must be called
                    // before Show.
                    CreateProgressMeter(_title, _status, _indeterminate, _cancelable, _owner);

                    // Configure event to shut down dispatcher on window close. This must be
                    // the last handler on the Closed stack.
                    ProgressMeterClosed += delegate
                    {
                        // Background priority lets work already queued at Normal priority run
                        // before shutdown.
                        Dispatcher.CurrentDispatcher.BeginInvokeShutdown(DispatcherPriority.Background);
                    };
                }
                finally
                {
                    // Allow foreground thread to continue so caller can start feeding updates to the progress meter
                    threadStartedEvent.Set();
                }

                // A caller's setter issued before this point waits in Invoke until Dispatcher.Run
                // below begins processing the queue.
                ShowProgressMeter();

                // Pumps messages until one of the shutdown handlers stops the dispatcher, after
                // which the thread exits.
                Dispatcher.Run();
            });

            // Configure thread for STA since this is a UI operation 
            backgroundThread.SetApartmentState(ApartmentState.STA);
            backgroundThread.Start();

            // Wait for background thread to initialize the progress meter window and UI thread
            threadStartedEvent.WaitOne();
        }

        public void Close()
        {
            // Close and Dispose are the same path; ProgressMeter disposes the instance and drops
            // it, then builds a new one at the next Start.
            Dispose();
        }

        private void ReleaseUnmanagedResources()
        {
            try
            {
                // Detaches the cancel relay first, so closing the window cannot raise OnCancelled.
                _viewModel.PropertyChanged -= ViewModel_PropertyChanged;
            }
            catch (Exception e)
            {
                Log.Error("Unable to remove ViewModel PropertyChanged event handler:", e);
            }

            try
            {
                // Closes the window on its own thread; the Closed handler added last then shuts
                // the dispatcher down.
                ProgressMeterDispatcher.Invoke(new MethodInvoker(CloseProgressMeter));
            }
            catch (Exception e)
            {
                Log.Error("Unable to dispose of Progress Meter:", e);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            // Repeated calls do nothing; the finalizer passes false and leaves the window alone.
            if (_disposed)
            {
                return;
            }

            if (disposing)
            {
                // clean up managed resources
                ReleaseUnmanagedResources();
            }

            _disposed = true;
        }

        ~ProgressMeterWindowImpl()
        {
            Dispose(false);
        }
    }
}
