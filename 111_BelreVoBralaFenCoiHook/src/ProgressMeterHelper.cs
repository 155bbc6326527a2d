/*
 * Shows the desktop progress meter while the web-app loads and turns a user cancel into a Canceled
 * event. Show starts the meter and launches a background probe that polls IsCanceled every 200 ms.
 * Close cancels that probe through the shared token source, waits for it, then completes the
 * meter. The _isOpen flag makes a repeated Show return early, so one meter and one probe exist at
 * a time.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.OfficeProgressMeter;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.OfficeProgressMeter;
using BelreVo.BralaFen.CoiHook.Properties;

namespace BelreVo.BralaFen.CoiHook
{
    /// <summary>
    /// Wrapper around the desktop progress meter
    /// </summary>
    public class ProgressMeterHelper : IProgressMeterHelper
    {
        private CancellationTokenSource _tokenSource;
        private Task _cancelProbeTask;
        private bool _isOpen;
        private readonly IProgressMeter _progressMeter;

        public event EventHandler Canceled;

        public ProgressMeterHelper()
        {
            _progressMeter = (IProgressMeter) new ProgressMeter();
        }

        public void Show()
        {
            try
            {
                if (_isOpen)
                {
                    // we shouldn't show the desktop's progress-meter more than once.
                    return;
                }

                // The owner window comes from CoiHandler.Director, so the director must be set
                // before Show; if this throws, _isOpen stays false and no probe starts.
                _progressMeter.Start(Constants.ProductName, Resources.LoadingMsg, true, CoiHandler.Director.GetActiveWindow(), true);

                _isOpen = true;
                _tokenSource = new CancellationTokenSource();
                _cancelProbeTask = CheckForCancellationAsync(_tokenSource.Token);
            }
            catch (COMException e)
            {
                Log.Error("COMException getting the Active Window, ProgressMeter Start unsuccessful.", e);
            }
            catch (Exception e)
            {
                Log.Error("Exception caught trying to show progress meter.", e);
            }
        }

        public async void Close()
        {
            try
            {
                if (!_isOpen)
                {
                    return;
                }
                _tokenSource.Cancel();
                // Waiting here makes sure the probe has stopped polling before the meter is
                // completed in the finally block.
                await _cancelProbeTask;
                _tokenSource.Dispose();
            }
            catch (Exception e)
            {
                Log.Error("Exception caught trying to close progress-meter and cleanup ProgressMeterHandler.", e);
            }
            finally
            {
                // The finally block also runs on the early return when the meter is not open, so
                // Complete(false) is called even then.
                _progressMeter.Complete(false);
                _isOpen = false;
            }
        }

        private async Task CheckForCancellationAsync(CancellationToken token)
        {
            try
            {
                while (!token.IsCancellationRequested)
                {
                    if (_progressMeter.IsCanceled())
                    {
                        // The probe returns after the first cancel, so Canceled is raised at most
                        // once per Show.
                        Canceled?.Invoke(this, EventArgs.Empty);
                        return;
                    }
                    // Passing the token lets Close wake this delay at once instead of waiting out
                    // the 200 ms.
                    await Task.Delay(200, token);
                }
            }
            catch (TaskCanceledException)
            {
                // This is expected as we are cancelling an async task waking up every 0.2 second.
                // This is just a catch-all in case Task.Delay isn't cancelled in time.
            }
            catch (ObjectDisposedException e)
            {
                Log.Error("A disposed cancellation-token was passed to the async task that probes progress-meter for cancellation.", e);
            }
            catch (Exception e)
            {
                Log.Error("Exception caught in the async task that probes progress-meter for cancellation.", e);
            }
        }
    }
}
