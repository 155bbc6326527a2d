using System;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
	/// <summary>
	///     This class mimics a historical fetcher and adds caching.
	///     It takes a generator function, which will be called whenever it wants to do some fql work that cannot
	///     be served by the cache.
	///     <para />
	///     Once the generator is called, it will request an IHistoricalFetcher. The fetcher is then just expected
	///     to be able to Execute the FqlRequestsGroup it receives. The responsibility of updating the cache to
	///     contain any new responses does not lie with the fetcher, but with the FqlFetcherWithCacheAndAggregator.
	///     <para />
	///     This way, we can have several instances of the FqlFetcherWithCacheAndAggregator uniting different
	///     semantics (different ways of querying and different fetchers). They can all populate and take
	///     advantage of the same cache, while doing so with an abstraction over the fetcher's implementation
	///     details. Only the generator that constructs this class must know about the types.
	/// </summary>
	/// <remarks>
	///     All calls of the individual fetchers call into the same shared DataCache.
	/// </remarks>
	internal class FqlFetcherWithCacheAndAggregator : IHistoricalFetcher
	{
		// The shared cache and execution lock that all FqlFetcherWithCacheAndAggregators use.
		private static readonly DataCache Cache = new DataCache();
		/// <summary>
		/// Serialises every execute across all instances, so cache population, the fetch and the
		/// cache update for one group never interleave with another's.
		/// </summary>
		private static readonly object ExecuteLock = new object();

		private readonly Func<IHistoricalFetcher> _historicalFetcherGenerator;
		private string _calendar;
		private bool _isLegacyFetchStrategy;
		private CacheMode _cacheMode;
		private FqlExecuteSessionAggregator _fqlExecuteSessionAggregator;

		public FqlFetcherWithCacheAndAggregator(Func<IHistoricalFetcher> fetcherGenerator)
		{
			Contract.Requires(fetcherGenerator != null);
			_historicalFetcherGenerator = fetcherGenerator;
			_calendar = string.Empty;
			_cacheMode = CacheMode.DISABLED;
		}

		/// <summary>
		/// Timing covers only the fetch. StartTime is set when the session is built, and EndTime is
		/// stamped only when an aggregator is attached, so unaggregated sessions are discarded
		/// anyway.
		/// </summary>
		public void Execute(FqlGroup fqlRequests, CancellationToken cancellationToken = default(CancellationToken))
		{
			Contract.Requires(fqlRequests != null);

			var session = new FqlExecuteSession(fqlRequests, _calendar);
			FqlExecute(session.RequestGroup, cancellationToken);
			if (_fqlExecuteSessionAggregator != null)
			{
				session.EndTime = DateTime.Now;
				_fqlExecuteSessionAggregator.AddSession(session);
			}
		}

		public void SetCalendar(string calendar)
		{
			Contract.Requires(calendar != null);
			_calendar = calendar;
		}

		/// <summary>
		/// Records whether the legacy fetch strategy is requested.
		/// </summary>
		public void SetIsLegacyFetchStrategy(bool useLegacyFetcher)
		{
			_isLegacyFetchStrategy = useLegacyFetcher;
		}

		public void SetCacheMaxLife(TimeSpan maxLife)
		{
			Cache.MaxLife = maxLife;
		}

		public void SetCacheMaxSize(int maxSize)
		{
			Cache.MaxSize = maxSize;
		}

		public void SetCacheMode(CacheMode mode)
		{
			_cacheMode = mode;
			if (mode == CacheMode.DISABLED)
			{
				Cache.Clear();
			}
		}

		public void ClearCache()
		{
			Cache.Clear();
		}

		public CacheMode GetCacheMode()
		{
			return _cacheMode;
		}

		public void SetFqlExecuteSessionAggregator(FqlExecuteSessionAggregator aggregator)
		{
			_fqlExecuteSessionAggregator = aggregator;
		}

		public void ClearFqlExecuteSessionAggregator()
		{
			SetFqlExecuteSessionAggregator(null);
		}

		private void FqlExecute(FqlGroup fqlRequests, CancellationToken cancellationToken)
		{
			Contract.Requires(fqlRequests != null);

			// An empty group returns before taking the lock and never invokes the generator, so no
			// fetcher is created.
			if (fqlRequests.Requests.Count == 0)
			{
				return;
			}

			lock (ExecuteLock)
			{
				FqlGroup fetchedRequests;
				// Use the cache if the user requests it.
				if (_cacheMode == CacheMode.ENABLED && fqlRequests.CanUseCache)
				{
					// Every ticker also requests its GMT offset.
					const string gmtOffsetRequestCode = "ICS_RT_TS_TIMEZONE_GMT_OFFSET();";

					// The ticker list is materialised with ToList first because AddRequest changes
					// fqlRequests.Requests, which would break a live enumeration.
					foreach (var ticker in fqlRequests.Requests.Select(x => x.Key.Ticker).ToList())
					{
						var padded = new FqlRequest(ticker, gmtOffsetRequestCode);
						// This adds requests to the caller's group itself, so after Execute the
						// caller sees an extra GMT offset request per ticker.
						fqlRequests.AddRequest(padded);
					}

					// Fills Response on every request the cache can answer for this calendar;
					// anything left null still has to be fetched.
					Cache.PopulateRequests(fqlRequests, _calendar);

					var missingRequests = fqlRequests.Requests
						.Where(r => r.Value.Response == null);

					// The subset copies the same request values, so responses the fetcher writes
					// into it also appear in the caller's group. The local date policy is copied
					// so the fetcher treats the subset like the full group.
					fetchedRequests = new FqlGroup(missingRequests.ToDictionary(kvp => kvp.Key,
						kvp => kvp.Value))
					{
						UseTickersLocalDatePolicy = fqlRequests.UseTickersLocalDatePolicy
					};
				}
				else
				{
					fetchedRequests = fqlRequests;
				}

				// A fresh fetcher is generated for each execute, and it is handed the calendar
				// before Execute.
				var fetcher = _historicalFetcherGenerator.Invoke();
				fetcher.SetCalendar(_calendar);
				// When every request was served from the cache, the fetcher still runs, but with
				// an empty group.
				fetcher.Execute(fetchedRequests, cancellationToken);

				// Only the fetched subset is written back, so cached answers are not stored again.
				// In disabled mode nothing is written, and switching to disabled also clears the
				// cache.
				if (_cacheMode == CacheMode.ENABLED)
				{
					Cache.SetResponses(fetchedRequests, _calendar);
				}
			}
		}
	}
}
