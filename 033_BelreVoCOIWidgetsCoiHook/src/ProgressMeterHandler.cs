/*
 * Drives one shared progress window from nested Start, Update and Complete events using a
 * reference count. The first Start decides whether the meter is enabled and spawns the window on
 * the host's Office window; later Starts retitle and reset it. The window is disposed when the
 * count returns to zero or when a Complete is forced. SetApplication must run before the first
 * Start, since StartImpl reads the Office window handle. Each public method turns any exception
 * into PM_RESULT_FAIL on the event instead of throwing.
 */
using System;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Utilities.ProgressMeter;
using ProgressMeterConstants = BelreVo.Utilities.Office.ProgressMeterConstants;

namespace BelreVo.COIWidgets.CoiHook
{
    internal partial class ProgressMeterHandler
    {
        private ISpawner _progressMeter;
        /// <summary>
        /// Decided once per outermost Start; nested Starts and Updates reuse it.
        /// </summary>
        private bool _enabled;
        /// <summary>
        /// Counts open Starts, including ones that failed because the meter was disabled. Complete
        /// must therefore still be called after a failed Start to bring the count back to zero.
        /// </summary>
        private int _refCount;
        private OfficeApplication _officeApp;

        /// <summary>
        /// Wraps the host's Office application, whose window the meter is parented to.
        /// </summary>
        public void SetApplication(object application)
        {
            // A host that is none of these four leaves any earlier wrapper in place, or null on
            // the first call. In the null case a later enabled Start throws on Hwnd and reports
            // failure.
            switch (application)
            {
                case Microsoft.Office.Interop.Excel.Application excel:
                    _officeApp = new Utilities.Office.Excel.ExcelApplication(excel);
                    break;
                case Microsoft.Office.Interop.PowerPoint.Application powerPoint:
                    _officeApp = new Utilities.Office.PowerPoint.PowerPointApplication(powerPoint);
                    break;
                case Microsoft.Office.Interop.Word.Application word:
                    _officeApp = new Utilities.Office.Word.WordApplication(word);
                    break;
                case Microsoft.Office.Interop.Outlook.Application outlook:
                    _officeApp = new OutlookApplication(outlook);
                    break;
            }
        }

        public void Start(ProgressMeterStartEvent pmEvent)
        {
            try
            {
                pmEvent.Result = StartImpl(pmEvent);
            }
            catch (Exception e)
            {
                Log.Warn("Error starting progress meter in COI widgets", e);
                pmEvent.Result = ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
            }
        }

        public void Update(ProgressMeterUpdateEvent pmEvent)
        {
            try
            {
                pmEvent.Result = UpdateImpl(pmEvent);
            }
            catch (Exception e)
            {
                Log.Warn("Error updating progress meter in COI widgets", e);
                pmEvent.Result = ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
            }
        }

        public void Complete(ProgressMeterCompleteEvent pmEvent)
        {
            try
            {
                pmEvent.Result = CompleteImpl(pmEvent);
            }
            catch (Exception e)
            {
                Log.Warn("Error completing progress meter in COI widgets", e);
                pmEvent.Result = ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
            }
        }

        private ProgressMeterConstants.ProgressMeterResult StartImpl(ProgressMeterStartEvent pmEvent)
        {
            _refCount++;
            // Only the outermost Start evaluates Enabled. Example: Start, Start, Complete,
            // Complete opens one window and disposes it on the second Complete.
            if (_refCount == 1)
            {
                _enabled = Enabled();
                if (!_enabled)
                {
                    return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
                }

                _progressMeter = new ThreadSpawner<TitleProgressMeter>(pmEvent.Title, pmEvent.Status, pmEvent.Indeterminate, pmEvent.Cancelable, _officeApp.Hwnd);
                _progressMeter.Show();
            }
            else
            {
                if (!_enabled)
                {
                    return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
                }

                // A canceled meter returns PM_RESULT_CANCEL to a nested Start. Otherwise the
                // window takes the new title, status and mode, and its progress is reset to 0.
                if (_progressMeter.Canceled())
                {
                    return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_CANCEL;
                }

                _progressMeter.Title(pmEvent.Title);
                _progressMeter.Status(pmEvent.Status);
                _progressMeter.Indeterminate(pmEvent.Indeterminate);
                _progressMeter.Progress(0);
            }

            return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_SUCCESS;
        }

        private ProgressMeterConstants.ProgressMeterResult UpdateImpl(ProgressMeterUpdateEvent pmEvent)
        {
            if (!_enabled)
            {
                return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
            }

            // With no open Start, a meter that was never enabled already failed silently at the
            // check above. Only one left enabled by an earlier run reaches this warning.
            if (_refCount == 0)
            {
                Log.Warn("Tried to update Progress Meter when it was not started");
                return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
            }

            if (_progressMeter.Canceled())
            {
                return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_CANCEL;
            }

            // Each field is optional. A null field leaves that part of the window unchanged, so an
            // update can set only the status, only the value or only a warning.
            if (pmEvent.Status != null)
            {
                _progressMeter.Status(pmEvent.Status);
            }

            if (pmEvent.Value != null)
            {
                _progressMeter.Progress((double)pmEvent.Value);
            }

            if (pmEvent.Warning != null)
            {
                _progressMeter.AddWarning(pmEvent.Warning);
            }

            return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_SUCCESS;
        }

        private ProgressMeterConstants.ProgressMeterResult CompleteImpl(ProgressMeterCompleteEvent pmEvent)
        {
            // Rejects a Complete with no matching Start, so the count never goes negative.
            if (_refCount < 1)
            {
                Log.Warn("Tried to complete Progress Meter with a ref count of 0");
                return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
            }

            // Decremented before the enabled check, so a disabled Start/Complete pair still
            // balances.
            _refCount--;

            if (!_enabled)
            {
                return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_FAIL;
            }

            // Force closes the window whatever the nesting and zeroes the count. Example: two
            // Starts followed by a forced Complete leave _refCount at 0, so the next Complete hits
            // the guard above, logs a warning and fails.
            if (pmEvent.Force || _refCount == 0)
            {
                ((IDisposable)_progressMeter).Dispose();
                _progressMeter = null;
                _refCount = 0;
            }
            else
            {
                // A nested Complete shows the inner step as finished at 100 while the outer Start
                // keeps the window open. A canceled window is left as it is.
                if (!_progressMeter.Canceled())
                {
                    _progressMeter.Status("Completed");
                    _progressMeter.Progress(100);
                }
            }

            return ProgressMeterConstants.ProgressMeterResult.PM_RESULT_SUCCESS;
        }

        private bool Enabled()
        {
            try
            {
                if (_officeApp is OutlookApplication)
                {
                    return false;
                }

                // Both the registry setting and the Atlas feature must allow the meter. Because &&
                // short-circuits, the feature check is skipped when the registry says no, so only
                // one of the two log lines appears.
                return EnabledInRegistry() && FeatureActive();
            }
            catch (Exception e)
            {
                Log.Warn("Error checking if Progress Meter is enabled", e);
                return false;
            }
        }

        private static bool EnabledInRegistry()
        {
            if (!ProgressMeterWrapperImpl.ShowProgressMeter)
            {
                Log.Info("Progress Meter is disabled in the registry");
                return false;
            }

            return true;
        }

        private static bool FeatureActive()
        {
            if (!ProgressMeterWrapperImpl.FeatureActive())
            {
                Log.Info("Progress Meter is disabled because the Atlas Feature is not active");
                return false;
            }

            return true;
        }
    }
}
