/*
 * Keeps the Cloud Refresh ribbon button's icon in step with the refresh state by listening for a
 * named system event. InitializeInCSharp sets the icon once, makes MainThread ready and then
 * starts a background thread that waits on the "Cloud_Refresh_NOTIFY" event. Each signal posts
 * UpdateIcon to MainThread. UpdateIcon maps the current button state to an icon name, stores that
 * name as a COI director setting and invalidates the ribbon control. Both COI director references
 * are set once in the constructor and shared by every later call. StopListening sets a volatile
 * flag that the wait loop reads.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using coidirector = BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using static BelreVo.Utilities.Atlas.CloudRefreshNotificationEvent;

namespace BelreVo.Utilities.Office.Excel.CloudRefresh
{
    /// <summary>
    /// A COM-visible IUnknown interface with a fixed GUID, so COM callers can reach
    /// InitializeInCSharp through it.
    /// </summary>
    [ComVisible(true)]
    [Guid("08ab7498-022e-43d7-ab6b-54813f0b1ee4")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface INotificationHandler
    {
        void InitializeInCSharp();
    }

    public class NotificationHandler : INotificationHandler
    {
        private readonly coidirector.ICoiDirectorInternal _coiDirector;
        private readonly coidirector.ICoiDirectorOffice12DynamicMenuing _coiDirectorOffice12DynamicMenuing;

        /// <summary>
        /// COM activation needs a public parameterless constructor; this one fetches the director
        /// from OfficeUtilities and chains to the main constructor.
        /// </summary>
        public NotificationHandler() : this(OfficeUtilities.GetCoiDirectorInternal()) { }

        /// <summary>
        /// Maps each of the four button states to the setting value the ribbon reads; a state with
        /// no entry falls back to IconDefault in UpdateIcon.
        /// </summary>
        private readonly Dictionary<CloudRefreshButtonState, string> _iconMapping = new Dictionary<CloudRefreshButtonState, string>()
        {
            {CloudRefreshButtonState.Default, IconDefault },
            {CloudRefreshButtonState.Completed, IconCompleted },
            {CloudRefreshButtonState.Failed, IconFailed },
            {CloudRefreshButtonState.Refreshing, IconRefreshing }
        };
        private const string IconDefault = "CLOUD_REFRESH_RIBBON_DEFAULT";
        private const string IconCompleted = "CLOUD_REFRESH_RIBBON_COMPLETED";
        private const string IconFailed = "CLOUD_REFRESH_RIBBON_FAILED";
        private const string IconRefreshing = "CLOUD_REFRESH_RIBBON_REFRESHING";

        /// <summary>
        /// Volatile so the monitor thread sees a write from StopListening; the loop only tests it
        /// after the next signal wakes the wait.
        /// </summary>
        volatile bool stopListening = false;

        /// <summary>
        /// Exceptions are logged, not thrown, so an object is still built; a null director leaves
        /// both fields null, and EnsureCoiDirectorNotNull then blocks every icon update.
        /// </summary>
        public NotificationHandler(coidirector.ICoiDirectorInternal coiDirector)
        {
            try
            {
                _coiDirector = coiDirector ?? throw new ArgumentNullException(nameof(coiDirector));

                // The same object has to serve as the dynamic-menuing interface, because
                // InvalidateControl is called through it.
                _coiDirectorOffice12DynamicMenuing = _coiDirector as coidirector.ICoiDirectorOffice12DynamicMenuing
                    ?? throw new InvalidOperationException($"The provided {nameof(coidirector.ICoiDirectorInternal)} does not implement {nameof(coidirector.ICoiDirectorOffice12DynamicMenuing)}.");
            }
            catch (Exception e)
            {
                OfficeLogger.Warn("Exception trying to construct NotificationHandler in CloudRefresh : " + e.Message);
            }
        }
        /// <summary>
        /// The order matters: MainThread must be ready before the thread starts, because every
        /// signal is posted to it.
        /// </summary>
        public void InitializeInCSharp()
        {
            try
            {
                UpdateIcon();

                if (!MainThread.IsReady)
                {
                    MainThread.InitializeIfNotReady();
                }

                // A background thread does not keep the process alive, so an endless wait here
                // cannot block Office from exiting.
                Thread thread = new Thread(StartMonitoringRegistryChangesAsync)
                {
                    // Make this a background thread, so we would never hang up office processes.
                    IsBackground = true,
                    Name = "CloudRefreshNotificationHandler"
                };
                thread.Start();
            }
            catch (Exception e)
            {
                OfficeLogger.Warn("Exception trying to initialize NotificationHandler in CloudRefresh : " + e.Message);
            }
        }

        /// <summary>
        /// Runs on the monitor thread until stopListening is set.
        /// </summary>
        private void StartMonitoringRegistryChangesAsync()
        {
            // A named event can be signalled from any process that opens "Cloud_Refresh_NOTIFY".
            // AutoReset clears the event when WaitOne returns.
            using (var notificationEvent = new EventWaitHandle(false, EventResetMode.AutoReset, "Cloud_Refresh_NOTIFY"))
            {
                while (!stopListening)
                {
                    notificationEvent.WaitOne();

                    // UpdateIcon runs through MainThread.Post rather than on this thread; the
                    // posted delegate ignores its state argument.
                    MainThread.Post((object _) => { UpdateIcon(); }, null);

                    // Clears any signal that came in while the update was being posted, so that
                    // signal does not start another pass of the loop.
                    notificationEvent.Reset();
                }
            }
        }

        /// <summary>
        /// Reads the state through the statically imported CloudRefreshNotificationEvent. The catch
        /// logs any failure, including one from the director calls, so the monitor loop keeps
        /// running.
        /// </summary>
        private void UpdateIcon()
        {
            try
            {
                var buttonState = GetCloudRefreshButtonState();
                if (!_iconMapping.TryGetValue(buttonState, out var icon))
                {
                    icon = IconDefault;
                }
                if (EnsureCoiDirectorNotNull())
                {
                    // The setting is written before the control is invalidated, so a refresh of
                    // "CloudRefreshButton" finds the new icon name.
                    _coiDirector.SetSetting("CloudRefreshButtonState", icon);
                    _coiDirectorOffice12DynamicMenuing.InvalidateControl("CloudRefreshButton");
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Exception trying to UpdateIcon for CloudRefresh: " + e.Message);
            }
        }

        /// <summary>
        /// Logs and returns false when construction did not set the director.
        /// </summary>
        private bool EnsureCoiDirectorNotNull()
        {
            if (_coiDirector == null)
            {
                OfficeLogger.Warn("_coiDirector in NotificationHandler is null");
                return false;
            }
            return true;
        }

        public void StopListening()
        {
            stopListening = true;
        }
    }
}
