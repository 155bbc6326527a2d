/*
 * Decides when a property may be marked initialized while it waits on the uninitialized properties
 * of other objects. Each waiting property is registered in a shared concurrent map from waiter to
 * its state. It completes at once in two cases. The first is when nothing it waits on is still
 * uninitialized. The second is when every waitee is either initialized or itself waiting only
 * inside the same cycle, which breaks mutual waits that could otherwise never finish. Otherwise it
 * starts the waitees' initialization, passes on the first fault or cancellation already present,
 * and reruns the whole check once any waitee task finishes. Each rerun recomputes the set of
 * uninitialized waitees from scratch.
 */
using System;
using System.Linq;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Core
{
	internal static class
	InitializationGraph
	{
		static readonly ConcurrentDictionary<ObservablePropertyBase, WaitState> _Waiting = new ConcurrentDictionary<ObservablePropertyBase, WaitState>();

		internal static bool
		NeedsFinalInitialize(ObservablePropertyBase waiter, IEnumerable<ObservableObject> waitees)
		{
			var waiteesArray = GetUninitializedProperties(waitees);
			var result = waiteesArray.Any();

			return result;
		}

		internal static void
		FinalInitialize(TaskCompletionSource<object> initTaskSrc, ObservablePropertyBase waiter, IEnumerable<ObservableObject> waitees)
		{
			var waiteesArray = GetUninitializedProperties(waitees);
			var state = new WaitState(waiter, waiteesArray);

			_Waiting[waiter] = state;

			// Example: property A waits on B, and B waits on A. When A registers, B is not in the
			// map and not initialized, so A keeps waiting. When B registers, the recursion reaches
			// A's state, finds B already seen and returns true, so B completes.
			if (state.Waitees.Length == 0 || AreAllCoWaiting(state))
			{
				_Waiting.TryRemove(state.Waiter, out state);
				state.Waiter.IsInitialized = true;

				initTaskSrc.SetResult(null);
			}
			else
			{
				var tasks = state.Waitees.Select(p => p.EnsureInitializedAsync()).ToArray();

				// A waitee whose initialization faulted or was cancelled passes that outcome on.
				var failed = tasks.FirstOrDefault(t => t.IsFaulted || t.IsCanceled);
				if (failed != null)
				{
					_Waiting.TryRemove(state.Waiter, out state);

					if (failed.IsFaulted)
						initTaskSrc.SetException(failed.Exception.InnerExceptions);
					else
						initTaskSrc.SetCanceled();

					return;
				}

				// After any waitee finishes the whole check is rerun.
				Tasks.WhenAny(tasks)
					.ContinueWith(
						t =>
						{
							// The original waitee objects are passed again, so properties that
							// finished in the meantime drop out of the recomputed list.
							FinalInitialize(initTaskSrc, waiter, waitees);
						},
						System.Threading.CancellationToken.None,
						TaskContinuationOptions.NotOnFaulted | TaskContinuationOptions.NotOnCanceled | TaskContinuationOptions.ExecuteSynchronously,
						TaskScheduler.Default
					);
			}
		}

		static ObservablePropertyBase[]
		GetUninitializedProperties(IEnumerable<ObservableObject> waitees)
		{
			var results =
				waitees.Select(o => o.Properties.Where(p => !p.IsInitialized))
					.Flatten()
					.ToArray();

			return results;
		}

		static bool
		AreAllCoWaiting(WaitState state)
		{
			var result = AreAllCoWaitingImpl(state, new HashSet<ObservablePropertyBase>());

			return result;
		}

		static bool
		AreAllCoWaitingImpl(WaitState state, HashSet<ObservablePropertyBase> seen)
		{
			// A waiter already visited closes a cycle and counts as co-waiting. This also stops
			// the recursion from looping forever.
			if (seen.Contains(state.Waiter))
			{
				return true;
			}

			seen.Add(state.Waiter);

			foreach (var waitee in state.Waitees)
			{
				var waiteeState = default(WaitState);

				if (_Waiting.TryGetValue(waitee, out waiteeState))
				{
					if (!AreAllCoWaitingImpl(waiteeState, seen))
					{
						return false;
					}
				}
				else if (!waitee.IsInitialized)
				{
					return false;
				}
			}

			return true;
		}

		class WaitState
		{
			public readonly ObservablePropertyBase Waiter;
			public readonly ObservablePropertyBase[] Waitees;

			public
			WaitState(ObservablePropertyBase waiter, ObservablePropertyBase[] waitees)
			{
				Waiter = waiter;
				Waitees = waitees;
			}
		}
	}
}
