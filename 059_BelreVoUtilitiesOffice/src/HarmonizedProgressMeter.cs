using System;
using System.Security.Authentication;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.DataService;
using BelreVo.Interop.OfficeProgressMeter;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.OfficeProgressMeter;

namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// Shows a progress meter, parented to the active window, while the object is in scope.
    /// </summary>
    public sealed class HarmonizedProgressMeter : IDisposable
    {
        private readonly ICoiDirectorInternal _coiDirector;
        private readonly IProgressMeter _progressMeter;

        /// <summary>
        /// Starts a progress meter scope.
        /// </summary>
        /// <param name="coiDirector">CoiDirectory, assumed initialized.</param>
        /// <param name="title">Title of the progress meter.</param>
        /// <exception cref="AuthenticationException">If DataService user is <i>not</i> authenticated.</exception>
        public HarmonizedProgressMeter(ICoiDirectorInternal coiDirector, string title)
        {
            // The progress meter is shown only for an online or freshly logged-on user. Otherwise
            // the constructor throws, and no meter exists for Dispose to complete.
            IAuthDialog authDialog = new AuthDialogClass();

            if (authDialog.IsOnline() || authDialog.LogOn())
            {
                _coiDirector = coiDirector;
                // 0 means no parent window. This is the fallback when the Director call fails.
                var activeWindow = 0;
                try
                {
                    activeWindow = _coiDirector.GetActiveWindow();
                }
                catch (Exception ex)
                {
                    Log.Warn(
                        "Failed to get the active Excel window from Director. Will launch progress-meter without a parent.",
                        ex);
                }

                _progressMeter = new BelreVo.Utilities.OfficeProgressMeter.ProgressMeter();
                // The parent is the active window handle, or 0 when it is unavailable.
                _progressMeter.Start(title, Properties.Resources.RefreshPrepareMsg, true, activeWindow, true);
            }
            else
            {
                throw new AuthenticationException("Unable to authenticate");
            }
        }

        public void Dispose()
        {
            // The null check covers a meter that was never created.
            _progressMeter?.Complete(true);
        }
    }
}
