/*
 * Entry points for driving a progress meter through the COI director, plus registry and
 * feature-flag queries about it. The public wrapper only maps convenience overloads onto the
 * implementation: every status and value combination becomes one Update call, Warn is an update
 * that carries only a warning, and ForceComplete is Complete with force set. Each implementation
 * method builds the matching event, posts it and returns its result. Any exception is logged as a
 * warning and reported as Failure.
 */
using System;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office
{
    public static class ProgressMeterWrapper
    {
        public static ProgressMeterConstants.ProgressMeterResult Start(ICoiDirectorInternal coiDirectorInternal,
            string title, string status, bool indeterminate, bool cancelable = false)
        {
            return ProgressMeterWrapperImpl.Start(coiDirectorInternal, title, status, indeterminate, cancelable);
        }

        public static ProgressMeterConstants.ProgressMeterResult Update(ICoiDirectorInternal coiDirectorInternal,
            string status, double value)
        {
            // Named arguments leave the other optional parameters null, so the event carries only
            // the values given.
            return ProgressMeterWrapperImpl.Update(coiDirectorInternal, status:status, value:value);
        }

        public static ProgressMeterConstants.ProgressMeterResult Update(ICoiDirectorInternal coiDirectorInternal,
            string status)
        {
            return ProgressMeterWrapperImpl.Update(coiDirectorInternal, status: status);
        }

        public static ProgressMeterConstants.ProgressMeterResult Update(ICoiDirectorInternal coiDirectorInternal,
            double value)
        {
            return ProgressMeterWrapperImpl.Update(coiDirectorInternal, value:value);
        }

        public static ProgressMeterConstants.ProgressMeterResult Update(ICoiDirectorInternal coiDirectorInternal)
        {
            // With no arguments, the update event carries no properties beyond its action ID.
            return ProgressMeterWrapperImpl.Update(coiDirectorInternal);
        }

        public static ProgressMeterConstants.ProgressMeterResult Warn(ICoiDirectorInternal coiDirectorInternal,
            string warning)
        {
            // Sent as an update with only WARNING set, so the event carries no status or value.
            return ProgressMeterWrapperImpl.Update(coiDirectorInternal, warning: warning);
        }

        public static ProgressMeterConstants.ProgressMeterResult Complete(ICoiDirectorInternal coiDirectorInternal)
        {
            return ProgressMeterWrapperImpl.Complete(coiDirectorInternal);
        }

        public static ProgressMeterConstants.ProgressMeterResult ForceComplete(ICoiDirectorInternal coiDirectorInternal)
        {
            // Same as Complete except that FORCE is written as true.
            return ProgressMeterWrapperImpl.Complete(coiDirectorInternal, true);
        }
    }

    public static class ProgressMeterWrapperImpl
    {
        public static ProgressMeterConstants.ProgressMeterResult Start(ICoiDirectorInternal coiDirectorInternal, 
            string title, string status, bool indeterminate, bool cancelable)
        {
            try
            {
                var evt = new ProgressMeterStartEvent(title, status, indeterminate, cancelable);
                return evt.Post(coiDirectorInternal);
            }
            catch (Exception e)
            {
                Log.Warn("Error in ProgressMeterWrapper.Start", e);
            }

            // Reached only after an exception, so callers get Failure instead of the exception;
            // Update and Complete follow the same pattern.
            return ProgressMeterConstants.ProgressMeterResult.Failure;
        }

        public static ProgressMeterConstants.ProgressMeterResult Update(ICoiDirectorInternal coiDirectorInternal,
            string status = null, double? value = null, string warning = null)
        {
            try
            {
                var evt = new ProgressMeterUpdateEvent(status, value, warning);
                return evt.Post(coiDirectorInternal);
            }
            catch (Exception e)
            {
                Log.Warn("Error in ProgressMeterWrapper.Update", e);
            }

            return ProgressMeterConstants.ProgressMeterResult.Failure;
        }

        public static ProgressMeterConstants.ProgressMeterResult Complete(ICoiDirectorInternal coiDirectorInternal,
            bool force = false)
        {
            try
            {
                var evt = new ProgressMeterCompleteEvent(force);
                return evt.Post(coiDirectorInternal);
            }
            catch (Exception e)
            {
                Log.Warn("Error in ProgressMeterWrapper.Complete", e);
            }

            return ProgressMeterConstants.ProgressMeterResult.Failure;
        }

        /// <summary>
        /// Backed by the ShowProgressMeter value under the "Excel Link" registry key, so a change
        /// made through the setter persists in the registry.
        /// </summary>
        public static bool ShowProgressMeter
        {
            get
            {
                return RegistryHelper.GetRegistryBoolSetting("Excel Link", "ShowProgressMeter", true);
            }
            set
            {
                RegistryHelper.SetRegistryBoolSetting("Excel Link", "ShowProgressMeter", value);
            }
        }

        /// <summary>
        /// Only reads the LeoXllLoaded registry setting under OfficeIntegration; nothing in this
        /// class writes it.
        /// </summary>
        public static bool LeoXllLoaded()
        {
            return RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "LeoXllLoaded", false);
        }

        /// <summary>
        /// Asks the product-validity check whether the CoiProgressMeterRelease feature is active.
        /// </summary>
        public static bool FeatureActive()
        {
            return AtlasProductValidity.IsAtlasFeatureActive("CoiProgressMeterRelease");
        }
    }
}
