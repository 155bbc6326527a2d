/*
 * Runs reads and writes of the progress meter's view state on the window's dispatcher thread, and
 * turns every failure into a logged warning. TryGetProperty and TrySetProperty wrap the caller's
 * delegate in TryGetter or TrySetter, then pass it to GetProperty or SetProperty, which run it
 * through Dispatcher.Invoke. Failures are caught at two levels: inside the dispatched call for
 * errors thrown by the delegate, and outside it for errors in dispatching itself. A failed read
 * returns the type's default, e.g. false for a bool.
 */
using System;
using System.Windows.Forms;
using System.Windows.Threading;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.OfficeProgressMeter.Helpers
{
    internal class DispatchedPropertyAccessor
    {
        private static TPropType GetProperty<TPropType>(Dispatcher obj, Func<TPropType> getter)
        {
            var valueToReturn = default(TPropType);
            // Invoke blocks until the delegate has run on the dispatcher thread, so the captured
            // local already holds the getter's result when it is returned.
            obj.Invoke(DispatcherPriority.Normal, new MethodInvoker(() => valueToReturn = getter()));
            return valueToReturn;
        }

        private static void SetProperty<TPropType>(Dispatcher obj, Action<TPropType> setter, TPropType value)
        {
            obj.Invoke(DispatcherPriority.Normal, new MethodInvoker(() => setter(value)));
        }

        private static TPropType TryGetter<TPropType>(Func<TPropType> getter)
        {
            try
            {
                return getter();
            }
            catch (Exception e)
            {
                Log.Warn("Error in Progress Meter's property getter:", e);
                return default(TPropType);
            }
        }

        private static void TrySetter<TPropType>(Action<TPropType> setter, TPropType value)
        {
            try
            {
                setter(value);
            }
            catch (Exception e)
            {
                Log.Warn("Error in Progress Meter's property setter:", e);
            }
        }

        public static TPropType TryGetProperty<TPropType>(Dispatcher obj, Func<TPropType> getter)
        {
            try
            {
                return GetProperty(obj, () => TryGetter(getter));
            }
            catch (Exception e)
            {
                Log.Warn("Unable to get Progress Meter's property:", e);
                return default(TPropType);
            }
        }

        public static void TrySetProperty<TPropType>(Dispatcher obj, Action<TPropType> setter, TPropType value)
        {
            try
            {
                SetProperty(obj, x => TrySetter(setter, x), value);
            }
            catch (Exception e)
            {
                Log.Warn("Unable to set Progress Meter's property:", e);
            }
        }
    }
}
