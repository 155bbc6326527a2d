/*
 * Routes actions either to a dispatcher captured when the type is first initialized or to the
 * thread pool, wrapping each action in SafeInvoke. It also holds a start flag that only moves from
 * false to true.
 */
using System;
using System.Threading;
using System.Windows.Threading;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;

namespace SDMUtilities.Utilities
{
	public class AppEnvironment : IDisposable
	{
		public const string SdmRegistryKey = @"HKEY_CURRENT_USER\SOFTWARE\BelreVo\RalroMex\SourceDocumentManager";
		public const string SdmOnlineKey = @"RalroMex/SourceDocumentManager";

		/// <summary>
		/// Captured during type initialization, so it belongs to whichever thread first touches
		/// this class.
		/// </summary>
		protected static readonly Dispatcher UIDispatcher = Dispatcher.CurrentDispatcher;

		private static bool _isStartedNormally;

		public static bool IsStartedNormally
		{
			get => _isStartedNormally;
			set
			{
				// Once the flag is true, a later false is logged and ignored, so it acts as a
				// one-way latch.
				if (_isStartedNormally && (value == false))
				{
					Logger.LogWarning("Cannot change IsStartedNormally back to false.");
					return;
				}

				_isStartedNormally = value;
			}
		}

		protected AppEnvironment() { }

		/// <summary>
		/// Invoke blocks the caller until the dispatcher thread has run the action, whereas
		/// BeginInvoke below returns at once.
		/// </summary>
		public static void InvokeOnMainDispatcher(Action action) => UIDispatcher.Invoke(() => action.SafeInvoke());

		public static void BeginInvokeOnMainDispatcher(Action action, DispatcherPriority priority = DispatcherPriority.Background)
			=> UIDispatcher.BeginInvoke(new Action(() => action.SafeInvoke()), priority);

		public static void ExecuteAsync(Action action) => ThreadPool.QueueUserWorkItem(state => action.SafeInvoke());

		public virtual void Dispose() { }
	}
}
