/*
 * Records chart calls in a queue and, after each log or clear, tells the registered callbacks that
 * the log changed. Each callback is stored under an identifier together with the dispatcher of the
 * thread that registered it. Notification groups the callbacks by dispatcher and posts one
 * asynchronous batch to each dispatcher, so every callback runs on the thread that registered it.
 * Each collection has its own lock, and readers get a snapshot copy from GetLog.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Windows.Threading;

namespace BelreVo.Platform.Application.ICS.General
{
	/// <summary>
	///  keeps the log of <see cref="ChartCall"/>s that were made and notifies subscribers when it changes
	/// </summary>
	public class FdsChartDebuggerService
	{
		public void LogCall(ChartCall callMade)
		{
			Contract.Requires(null != callMade);
			lock (_chartCalls)
			{
				_chartCalls.Enqueue(callMade);
			}
			NotifySubscribers();
		}

		public void ClearLog()
		{
			lock (_chartCalls)
			{
				_chartCalls.Clear();
			}
			NotifySubscribers();
		}

		public void AddLogCallback(string callbackIdentifier, Action callback)
		{
			Contract.Requires(null != callback);
			lock (_callbacks)
			{
				// Registering an identifier that is already present replaces its earlier callback
				// and dispatcher instead of adding a second entry.
				_callbacks[callbackIdentifier] = new Tuple<Dispatcher, Action>(Dispatcher.CurrentDispatcher, callback);
			}
		}

		public void RemoveLogCallback(string callbackIdentifier)
		{
			lock (_callbacks)
			{
				_callbacks.Remove(callbackIdentifier);
			}
		}

		/// <summary>
		/// The callbacks are copied into threadToCallbacks while _callbacks is locked, and the lock
		/// is released before anything is posted. Callbacks can therefore add or remove
		/// subscriptions when they run.
		/// </summary>
		private void NotifySubscribers()
		{
			// get all the callbacks grouped by thread they need to run on.
			IDictionary<Dispatcher, IList<Action>> threadToCallbacks = new Dictionary<Dispatcher, IList<Action>>();
			lock (_callbacks)
			{
				foreach (Tuple<Dispatcher, Action> kvp in _callbacks.Values)
				{
					if (threadToCallbacks.ContainsKey(kvp.Item1))
					{
						threadToCallbacks[kvp.Item1].Add(kvp.Item2);
						continue;
					}
					threadToCallbacks.Add(kvp.Item1, new List<Action> { kvp.Item2 });
				}
			}

			// invoke all the callbacks on their respective threads asynchronously
			foreach (KeyValuePair<Dispatcher, IList<Action>> threadToCallbacks_ in threadToCallbacks)
			{
				threadToCallbacks_.Key.BeginInvoke((Action)(() =>
				{
					foreach (Action callback in threadToCallbacks_.Value)
					{
						callback();
					}
				}));
			}
		}

		public IList<ChartCall> GetLog()
		{
			lock (_chartCalls)
			{
				// The copy keeps queue order, oldest call first, so callers can iterate it while
				// other threads keep logging.
				return new List<ChartCall>(_chartCalls);
			}
		}

		private readonly Queue<ChartCall> _chartCalls = new Queue<ChartCall>();
		private readonly IDictionary<string, Tuple<Dispatcher, Action>> _callbacks = new Dictionary<string, Tuple<Dispatcher, Action>>();
	}
}
