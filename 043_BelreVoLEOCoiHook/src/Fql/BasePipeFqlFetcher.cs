using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// Common interface converted from LEO's Fql class for the DataService fetcher implementations.
	/// </summary>
	internal abstract class BasePipeFqlFetcher : IFdsFql, IFqlFetcher, IFqlHelper
	{
		/// <summary>
		/// Used when the registry value FdsFonixReceiveTime is not set.
		/// </summary>
		private const int DefaultReceiveTimeMs = 100;

		protected readonly FqlRequestList _queuedRequests = new FqlRequestList();
		protected readonly Dictionary<FdsFormula, IFqlResponse> _results = new Dictionary<FdsFormula, IFqlResponse>();

		protected Func<bool> _isCanceled;
		protected readonly uint _receiveTimeMs;

		public BasePipeFqlFetcher(Func<bool> isCanceled)
		{
			_isCanceled = isCanceled;
			// Checked conversion throws OverflowException if the registry holds a negative value.
			_receiveTimeMs = checked((uint)RegistryHelper.GetRegistryIntSetting(
				"OfficeIntegration", "FdsFonixReceiveTime", DefaultReceiveTimeMs));
			Log.Debug($"Setting FdsFonixReceiveTime to {_receiveTimeMs} milliseconds");
		}

		public void QueueAsync(FdsFormula formula)
		{
			_queuedRequests.Add(formula);
		}

		/// <summary>
		/// Gets the results of the EqualsFdsFql function evaluation. Grabs this value from DataService and
		/// removes it before being returned.
		/// </summary>
		public IFqlResponse FetchAsync(FdsFormula formula)
		{
			// Throws KeyNotFoundException when there is no stored result, so check IsPending
			// first. The result can be fetched only once because it is removed.
			var result = _results[formula];
			_results.Remove(formula);
			return result;
		}

		/// <summary>
		/// Checks to see if the result currently exists in the pending results registry.
		/// </summary>
		public bool IsPending(FdsFormula formula)
		{
			return _results.ContainsKey(formula);
		}

		/// <summary>
		/// Because this interface eventually fetches all the queued FQL requests using FETCH_SYNC
		/// in DataService regardless, this can always return true.
		/// </summary>
		public bool FqlRequestsCanProceed()
		{
			return true;
		}

		/// <summary>
		/// Returns true if there are currently any requests queued for DataService to process.
		/// </summary>
		public bool HasQueuedRequests()
		{
			return _queuedRequests.Any();
		}

		/// <summary>
		/// Not strictly necessary
		/// </summary>
		public void BeginRefresh(string signal)
		{
		}

		public void FinishRefresh(string signal)
		{
		}

		/// <summary>
		/// Discards all stored results and queued requests.
		/// </summary>
		public void ClearRequests()
		{
			// The queue's Clear returns the removed requests, and they are thrown away here.
			_results.Clear();
			_queuedRequests.Clear();
		}

		/// <summary>
		/// Stores an error result for every queued request that has no result yet.
		/// </summary>
		protected void FillResultsWithErrors()
		{
			// return all error results for unfetched requests
			foreach (var request in _queuedRequests.Where(request => !_results.ContainsKey(request)))
			{
				_results[request] = new FqlError();
			}
		}

		/// <summary>
		/// Sends all queued requests, stores their results and returns the requests that were sent.
		/// </summary>
		public abstract IEnumerable<FdsFormula> MakeQueuedRequests();

		public abstract event EventHandler<ProgressUpdateEventArgs> ProgressUpdate;

		public abstract IFqlResponse FetchSync(FdsFormula formula);

		public abstract bool GetOnline();
	}
}
