/*
 * Runs property reads and writes synchronously on a given WPF dispatcher's thread. The Try
 * variants wrap the delegate so an exception it throws is logged as a warning on the dispatcher
 * thread, while an outer catch logs failures of the dispatch itself; in both cases reads fall back
 * to the type's default value.
 */
using System;
using System.Windows.Threading;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.ProgressMeter.Helpers
{
	internal class DispatchedPropertyAccessor
	{
		public static TPropType GetProperty<TPropType>(Dispatcher obj, Func<TPropType> getter)
		{
			// The getter runs on the dispatcher thread, so its result comes back through this
			// captured local, which Invoke has set by the time it returns.
			var valueToReturn = default(TPropType);
			obj.Invoke(DispatcherPriority.Normal, new System.Windows.Forms.MethodInvoker(
				() => { valueToReturn = getter(); })
			);
			return valueToReturn;
		}

		public static void SetProperty<TPropType>(Dispatcher obj, Action<TPropType> setter, TPropType value)
		{
			obj.Invoke(DispatcherPriority.Normal, new System.Windows.Forms.MethodInvoker(
				() => { setter(value); })
			);
		}

		private static TPropType TryGetter<TPropType>(Func<TPropType> getter)
		{
			try
			{
				return getter();
			}
			catch (Exception ex)
			{
				Log.Warn("Error in Progress Meter's property getter:", ex);
				return default(TPropType);
			}
		}

		private static void TrySetter<TPropType>(Action<TPropType> setter, TPropType value)
		{
			try
			{
				setter(value);
			}
			catch (Exception ex)
			{
				Log.Warn("Error in Progress Meter's property setter:", ex);
			}
		}

		public static TPropType TryGetProperty<TPropType>(Dispatcher obj, Func<TPropType> getter)
		{
			try
			{
				return GetProperty(obj, () => TryGetter(getter));
			}
			catch (Exception ex)
			{
				Log.Warn("Unable to get Progress Meter's property:", ex);
				return default(TPropType);
			}
		}

		public static void TrySetProperty<TPropType>(Dispatcher obj, Action<TPropType> setter, TPropType value)
		{
			try
			{
				SetProperty(obj, x => TrySetter(setter, x), value);
			}
			catch (Exception ex)
			{
				Log.Warn("Unable to set Progress Meter's property:", ex);
			}
		}
	}
}
