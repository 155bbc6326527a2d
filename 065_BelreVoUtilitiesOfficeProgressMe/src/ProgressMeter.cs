using System;
using System.Runtime.InteropServices;
using BelreVo.Interop.OfficeProgressMeter;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.OfficeProgressMeter.Helpers;
using BelreVo.Utilities.OfficeProgressMeter.Properties;

namespace BelreVo.Utilities.OfficeProgressMeter
{
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("2B80D0A6-B0ED-494E-8898-52887F12BA55")]
    public class ProgressMeter : ICancelableProgressMeter
    {
        /// <summary>
        /// Counts nested Start calls. It goes up once per enabled Start and down once per Complete,
        /// and it is shared by every ProgressMeter instance because it is static.
        /// </summary>
        internal static int RefCount;
        /// <summary>
        /// Static, so the most recently constructed instance decides whether every instance shows
        /// anything.
        /// </summary>
        private static bool _enabled;
        /// <summary>
        /// There is one window implementation per process. It is created on the first Start and
        /// disposed and nulled when the count drops to zero or Complete is forced.
        /// </summary>
        private static IProgressMeterImpl _progressMeterImpl;
        /// <summary>
        /// This is an instance field guarding static state, so two ProgressMeter objects do not
        /// serialize against each other.
        /// </summary>
        private readonly object _refCountLock = new object();

        /// <summary>
        /// The handlers subscribed on any instance, kept until removed, because the window they
        /// reach is shared. Each window a Start creates takes them.
        /// </summary>
        private static EventHandler<EventArgs> _onCancelled;

        /// <summary>
        /// Handlers attach to the current implementation and to each one a later Start creates, so
        /// subscribing before the first Start, or after a Complete disposes it, still reaches the
        /// window of the next Start.
        /// </summary>
        public event EventHandler<EventArgs> OnCancelled
        {
            add
            {
                _onCancelled += value;
                if (_progressMeterImpl != null)
                    _progressMeterImpl.OnCancelled += value;
            }
            remove
            {
                _onCancelled -= value;
                if (_progressMeterImpl != null)
                    _progressMeterImpl.OnCancelled -= value;
            }
        }

        public IntPtr WindowHandle
        {
            get
            {
                // Only the WPF window implementation exposes a handle. Any other implementation,
                // or none, yields IntPtr.Zero.
                var impl = _progressMeterImpl as ProgressMeterWindowImpl;
                return impl?.WindowHandle ?? IntPtr.Zero;
            }
        }

        public ProgressMeter()
        {
            // The registry is read once per construction, and the result overwrites the shared
            // flag for all instances.
            _enabled = IsEnabled();
        }

        /// <summary>
        /// Injects an implementation and the enabled flag directly, bypassing the registry. Because
        /// both are static, this replaces them for every instance.
        /// </summary>
        internal ProgressMeter(IProgressMeterImpl progressMeterThreadImpl, bool enabled)
        {
            _progressMeterImpl = progressMeterThreadImpl;
            _enabled = enabled;
        }

        /// <summary>
        /// Call Start at the begining of a long running operation to start up the ProgressMeter
        /// Can be called multiple times to "restart" the ProgressMeter after it has already been Closed using Complete
        /// Call this in response to an event handler in both Excel and Desktop after pushing a message to the message loop to release the user interface before executing the work
        /// </summary>
        /// <param name="title">Title of the ProgressMeter</param>
        /// <param name="status">Initial message to be displayed to the user</param>
        /// <param name="indeterminate">true if the work is indeterminate, false if the work is determinate</param>
        /// <param name="hwnd">Handle to the caller window - ProgressMeter will draw itself as modal to this window</param>
        /// <param name="cancelable">Indicates whether or not the process is cancelable or not</param>
        /// <returns></returns>
        public PROGRESSMETER_RESULT Start(string title, string status, bool indeterminate, int hwnd, bool cancelable = false)
        {
            return StartImpl(title, status, indeterminate, hwnd, cancelable);
        }

        /// <summary>
        /// Update the user interface with a new message and progress value
        /// </summary>
        /// <param name="status">Message to be displayed to the user</param>
        /// <param name="value">Numeric percentage of completion (0-100)</param>
        /// <returns></returns>
        public PROGRESSMETER_RESULT Update(string status, byte value)
        {
            return UpdateImpl(status,value);
        }

        /// <summary>
        /// Update the user interface with a new message
        /// </summary>
        /// <param name="status">Message to be displayed to the user</param>
        /// <returns></returns>
        public PROGRESSMETER_RESULT UpdateStatus(string status)
        {
            return UpdateImpl(status);
        }

        /// <summary>
        ///  Update the user interface with a new progress value
        /// </summary>
        /// <param name="value">Numeric percentage of completion (0-100)</param>
        /// <returns></returns>
        public PROGRESSMETER_RESULT UpdateProgress(byte value)
        {
            return UpdateImpl(progress:value);
        }

        /// <summary>
        /// Call IsCanceled periodically (~ once per second) to determine if the user canceled the operation. If true, user canceled, choose an exit path to stop processing
        /// </summary>
        /// <returns>TRUE if processing should be stopped, otherwise FALSE</returns>
        public bool IsCanceled()
        {
            // When disabled or not started, this reports not canceled, so pollers keep working.
            return _enabled && (_progressMeterImpl?.Canceled() ?? false);
        }

        /// <summary>
        /// Show non modal Warning in Progress Meter window
        /// </summary>
        /// <param name="warning">Warning message to be displayed in progress meter window</param>
        /// <returns></returns>
	    public PROGRESSMETER_RESULT Warn(string warning)
	    {
	        return UpdateImpl(warning:warning);
	    }

        /// <summary>
        /// This API closes the window if refCount is zero.
        /// useful in cases where close window is to be called without nested calls to closeWindow
        /// e.g taskpane code that calls CBOT macro which has a nested call to CloseProgressMeter
        /// </summary>
        /// <param name="force">Override the Reference Counter indicating if the window is still in use</param>
        /// <returns></returns>
        public PROGRESSMETER_RESULT Complete(bool force = false)
        {
            return CompleteImpl(force);
        }
        
        /// <summary>
        /// Call Start at the begining of a long running operation to start up the ProgressMeter
        /// Can be called multiple times to "restart" the ProgressMeter after it has already been Closed using Complete
        /// Call this in response to an event handler in both Excel and Desktop after pushing a message to the message loop to release the user interface before executing the work
        /// </summary>
        /// <param name="title">Title of the ProgressMeter</param>
        /// <param name="status">Initial message to be displayed to the user</param>
        /// <param name="indeterminate">true if the work is indeterminate, false if the work is determinate</param>
        /// <param name="hwnd">Handle to the caller window - ProgressMeter will draw itself as modal to this window</param>
        /// <param name="cancelable">Indicates whether or not the process is cancelable or not</param>
        /// <returns></returns>
        private PROGRESSMETER_RESULT StartImpl(string title, string status, bool indeterminate, int hwnd, bool cancelable = false)
        {
            try
            {
                if (!_enabled)
                    return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESSNODISPLAY;

                // Serialize access to managed resources accessed by different calling threads
                // Refcount should never change on a background thread (such as CurrentProcess.Exited
                // events), but if so, this would at least very likely terminate our progress meter loop.
                lock (_refCountLock)
                {
                    // Only the outermost Start (count going from 0 to 1) creates and shows the
                    // window. Nested Starts reuse it.
                    ++RefCount;
                    if (RefCount == 1)
                    {

                        // The implementation survives here only if a previous instance left one
                        // behind. Complete normally nulls it at zero.
                        if (_progressMeterImpl == null)
                        {
                            _progressMeterImpl = NewWindowImpl();
                            _progressMeterImpl.OnCancelled += _onCancelled;
                        }

                        // Parameters must be set before Show, because Show builds the window from
                        // these stored values on its own thread.
                        _progressMeterImpl.SetParameters(title, status, indeterminate, hwnd, cancelable);
			            _progressMeterImpl.Show();
                    }
                    else if (_progressMeterImpl == null)
                    {
                        // The count is already incremented before this return, so a matching
                        // Complete is still expected.
                        Log.Error("ProgressMeterThreadImpl is null");
                        return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT;
                    }
                    else if (_progressMeterImpl.Canceled())
                    {
                        // A nested Start after the user cancels returns CANCEL but still counts,
                        // so callers must still Complete.
                        return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_CANCEL;
                    }
                    else // PM already exists. Just update the information
                    {
                        // A nested Start retitles the shared window and resets the bar to 0.
                        // Cancelable cannot change after the first Start.
                        _progressMeterImpl?.Title(title);
                        _progressMeterImpl?.Status(status);
                        _progressMeterImpl?.Indeterminate(indeterminate);
                        _progressMeterImpl?.Progress(0);
                    }
                }
            }
            catch(Exception e)
            {
                Log.Error("Error in Progressmeter StartImpl", e);
                return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT;
            }
            return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESS;
        }

        /// <summary>
        /// The WPF window, named only here, so StartImpl compiles where WPF is not to be had
        /// </summary>
        private static IProgressMeterImpl NewWindowImpl() => new ProgressMeterWindowImpl();

        /// <summary>
        /// Update the user interface with a new message and progress value
        /// </summary>
        /// <param name="status">Message to be displayed to the user</param>
        /// <param name="progress">Numeric percentage of completion (0-100)</param>
        /// <returns></returns>
        private PROGRESSMETER_RESULT UpdateImpl(string status = null, byte? progress = null, string warning = null)
        {
            try
            {
                if (!_enabled)
                    return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESSNODISPLAY;

                // Serialize access to managed resources accessed by different calling threads
                // Refcount should never change on a background thread (such as CurrentProcess.Exited
                // events), but if so, this would at least very likely terminate our progress meter loop.
                lock (_refCountLock)
                {
                    // Only the count check is locked. The window calls below run outside the lock
                    // and can race with a concurrent Complete that nulls the implementation, which
                    // lands in the catch.
                    if (RefCount == 0)
                    {
                        Log.Warn("Tried to update ProgressMeter when it was not started");
                        return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT;
                    }
                }

                // Cancellation wins over every update. Once canceled, status, progress and
                // warnings are all ignored.
                if (_progressMeterImpl.Canceled())
                    return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_CANCEL;

                // Null means leave the status unchanged. An empty string still replaces the text.
                if (status != null)
                    _progressMeterImpl.Status(status);

                if (progress != null)
                {
                    // Values 101 to 255 fit a byte but are rejected. Any status passed in the same
                    // call has already been applied.
                    if (progress > Constants.MaxProgress)
                    {
                        Log.Error("Tried updating Progress value to be higher than 100");
                        return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT;
                    }
                    _progressMeterImpl.Progress((byte)progress);
                }

                if (warning != null)
                    _progressMeterImpl.AddWarning(warning);

            }
            catch(Exception e)
            {
                Log.Error("Error in ProgressMeter UpdateImpl", e);
                return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT;
            }
            return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESS;
        }

        /// <summary>
        /// This API closes the window if refCount is zero.
        /// useful in cases where close window is to be called without nested calls to closeWindow
        /// e.g taskpane code that calls CBOT macro which has a nested call to CloseProgressMeter
        /// </summary>
        /// <param name="force">Should close the window even if refCount > 0</param>
        /// <returns></returns>
        private PROGRESSMETER_RESULT CompleteImpl(bool force = false)
        {
            try
            {
                if (!_enabled)
                    return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESSNODISPLAY;

                // Serialize access to managed resources accessed by different calling threads
                // Refcount should never change on a background thread (such as CurrentProcess.Exited
                // events), but if so, this would at least very likely terminate our progress meter loop.
                lock (_refCountLock)
                {
                    // Completing more times than Start disposes any leftover window and still
                    // reports failure. The count is never driven below zero here.
                    if (RefCount < 1)
                    {
                        Log.Error("Tried to complete ProgressMeter with a refcount of " + RefCount);
                        _progressMeterImpl?.Dispose();
                        _progressMeterImpl = null;

                        return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT;
                    }

                    // For example, after three Starts the first Complete leaves 2, and the window
                    // stays open.
                    --RefCount;
                    // Force closes the window regardless of nesting and zeroes the count, so the
                    // outer callers' later Completes will hit the count-below-one path.
                    if (force || RefCount == 0 )
                    {
                        _progressMeterImpl?.Dispose();
                        _progressMeterImpl = null;
                        RefCount = 0;
                    }
                    else if (!_progressMeterImpl.Canceled())
                    {
                        _progressMeterImpl.Status(Resources.CompletedStatus);
                        _progressMeterImpl.Progress(100);
                    }

                }

            }
            catch(Exception e)
            {
                Log.Error("Error in ProgressMeter CompleteImpl", e);
                return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_BADRESULT;
            }
            return PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_SUCCESS;
        }

        private static bool IsEnabled()
        {
            try
            {
                // The meter defaults to shown when the setting is absent, per DefaultShowSetting.
                if (RegistryHelper.GetRegistryBoolSetting(Constants.XlLinkKeypath, Constants.ShowProgressMeterSetting,
                    Constants.DefaultShowSetting))
                    return true;

                Log.Info("ProgressMeter is disabled in the registry");
                return false;
            }
            catch (Exception e)
            {
                // A failed registry read disables the meter instead of showing it.
                Log.Warn("Error checking if ProgressMeter is enabled", e);                   
                return false;
            }
        }
    }
}
