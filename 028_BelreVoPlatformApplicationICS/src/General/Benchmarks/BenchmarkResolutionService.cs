using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.ComponentModel.Composition;
using Newtonsoft.Json;
using log4net;

using BelreVo.Interop.DataService;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.Utilities;
using IcsFetcherLight = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper;
using IcsFetcherWrapper = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FetcherWrapper;
using BelreVo.Platform.Application.ICS.Core.Logging;
#pragma warning disable 1591
namespace BelreVo.Platform.Application.ICS.General.Benchmarks
{ 
	/// <summary>
	/// MEF may create several instances of this service, but the resolution and upgrade caches are
	/// static, so every instance reads and fills the same caches.
	/// </summary>
	[PartCreationPolicy(CreationPolicy.Any)]
	[Export(typeof(IBenchmarkResolutionService))]
	public class BenchmarkResolutionService : IBenchmarkResolutionService
	{
		public const string PredefinedBenchmarkId = "Predefined";
		public const string LocalMarketIndexId = "localmarketindex";

		private readonly IStartupTimer _timer;
		private readonly IServiceProtocolFactory _serviceProtocolFactory;
		private readonly ILoggingService _loggingService;

		/// <summary>
		/// All three dependencies are required by contract, and later code uses them without null
		/// checks.
		/// </summary>
		[ImportingConstructor]
		public BenchmarkResolutionService(IStartupTimer timer,
			[Application.Composition.TORVOZOProtocolFactory] IServiceProtocolFactory serviceProtocolFactory,
			ILoggingService loggingService)
		{
			Contract.Requires(timer != null);
			Contract.Requires(serviceProtocolFactory != null);
			Contract.Requires(loggingService != null);

			_timer = timer;
			_serviceProtocolFactory = serviceProtocolFactory;
			_loggingService = loggingService;
		}

		private IServiceProtocol<T> GetServiceProtocol<T>() where T : IcsServiceResponse, new()
		{
			return _serviceProtocolFactory.CreateProtocol<T>();
		}


		//static to be threadsafe
		private static readonly ILog Log = LogManager.GetLogger(typeof(BenchmarkResolutionService));

		//static to be thread-safe
		private static BenchmarkResolutionCache _cache = new BenchmarkResolutionCache();
		private static BenchmarkUpgradeCache _upgradeCache = new BenchmarkUpgradeCache();

		/// <summary>
		/// Resolves a list of benchmarks into relative ids.
		/// 
		/// If benchmarks contains an empty string for ticker, that implies that the implicit self tickers for the benchmarks must be resolved, if not already cached
		/// </summary>
		/// <param name="benchmarks">The predefined or custom benchmarks to resolve</param>
		/// <param name="tickers">Tickers to find relative values for. Default is an entry which points to empty implicit relative id</param>
		/// <returns> Returns a list of Json Benchmark Resolutions</returns>
		public IEnumerable<ResolvedBenchmark> ResolveBenchmarks(List<string> benchmarks,
			List<string> tickers)
		{
            //We're going to want distinct InUse and tickers
            benchmarks = benchmarks.Distinct().ToList();
			// This must be captured before the filter on the next line removes empty strings;
			// otherwise the request for implicit self rows would be lost.
			var includeEmptyTicker = tickers.Contains(string.Empty);
			// From here on, tickers holds only real identifiers, so counts and the comma list
			// never include the empty entry.
			tickers = tickers.Distinct().Where(x => x != string.Empty).ToList();

			//If there are no passed in components, return an empty list of Ins, and let the collection handle the get all for SPAR case.
			if (!benchmarks.Any()
				|| ((!tickers.Any()) && !includeEmptyTicker))
			{
				// Returns nothing either when no benchmarks were asked for, or when there are no
				// real tickers and no empty ticker.
				return Enumerable.Empty<ResolvedBenchmark>();
			}

			List<ResolvedBenchmark> resolved;
			//shortcut this entirely if we already know the resolution.
			if (_cache.TryGetResolvedBenchmarks(tickers, benchmarks, out resolved))
			{
				// A hit only happens when every ticker and benchmark pair is cached. The empty
				// ticker's rows are not part of this lookup.
				return resolved;
			}

			resolved = new List<ResolvedBenchmark>();

			//if the include blank ticker is true, then add out the initial nodes
			if (includeEmptyTicker)
			{
				// Each benchmark gets one row with an empty RelativeID and no resolved ids.
				// CacheValues stores these rows under the empty id.
				resolved.AddRange(benchmarks.Select(bm =>
					new ResolvedBenchmark
					{
						DynamicID = bm,
						RelativeID = string.Empty,
						ResolvedIDs = Enumerable.Empty<string>().ToList()
					}));

				//if we don't have any more tickers to chase down, no need to go any further
				if (!tickers.Any())
				{
					return resolved;
				}
			}

			//Benchmark Session History contains 3 types of benchmarks we are going to resolve by direct call.

			//LocalMarketIndex (we'll do this first so we can order by performance)
			var requestLocalMarketIndex = benchmarks.Remove(BenchmarkResolutionService.LocalMarketIndexId);
			var requestPredefinedBenchmark = benchmarks.Remove(PredefinedBenchmarkId);

			// This is built after the removals. If only the special ids were asked for, it is
			// empty and the remaining-benchmarks step below is skipped.
			var benchmarksTogether = string.Join(",", benchmarks.ToArray());
			var tickersToGet = string.Join(",", tickers.ToArray());

			if (requestLocalMarketIndex)
			{
				var localMarketIndexResult = ResolveLocalMarketIndexDataDirect(tickersToGet);
				// An empty string means the data feed call failed. A body starting with "null" is
				// treated the same way, and both go to the backend service.
				if (string.IsNullOrEmpty(localMarketIndexResult)
					|| localMarketIndexResult.StartsWith("null", StringComparison.OrdinalIgnoreCase))
				{
					localMarketIndexResult = ResolveLocalMarketIndexIcsService(tickersToGet);
				}

				var deserializedLocalMarketIndex =
					JsonConvert.DeserializeObject<ResolvedBenchmarkDeserializer>(localMarketIndexResult);
				if (deserializedLocalMarketIndex != null)
				{
					resolved.AddRange(deserializedLocalMarketIndex.ResolvedBenchmarks);
				}
				else
				{
					// The backend also returns an empty string on failure. In that case no local
					// market index rows are added, and the remaining steps still run.
					Log.ErrorFormat("Benchmark Resolution Service Returned: '{0}' for Local Market Index fortickers: {1}", localMarketIndexResult, tickersToGet);
					resolved.AddRange(Enumerable.Empty<ResolvedBenchmark>().ToList());
				}
			}

			//Predefined Benchmarks
			if (requestPredefinedBenchmark)
			{
				var predefinedBenchmarks = PredefinedBenchmark(tickers);
				resolved.AddRange(predefinedBenchmarks);
			}

			//remaining benchmarks
			if (!string.IsNullOrEmpty(benchmarksTogether))
			{
				// The direct feed should return one row per benchmark and ticker pair. For
				// example, 2 benchmarks and 3 tickers give 6 rows. Any other count sends the whole
				// request to the backend instead.
				var expectedCount = benchmarks.Count * tickers.Count;

				var getResult = ResolveBenchmarkDataDirect(benchmarksTogether, tickersToGet);

				List<ResolvedBenchmark> getResolved = null;
				if (!string.IsNullOrEmpty(getResult) && !getResult.StartsWith("null", StringComparison.OrdinalIgnoreCase))
				{
					getResolved = JsonConvert.DeserializeObject<ResolvedBenchmarkDeserializer>(getResult).ResolvedBenchmarks;
				}

				//if we have to use the ics service for resolution | wasn't the expected count for some reason | blew up but didn't error
				if (getResolved == null || getResolved.Count != expectedCount)
				{
					var deserializedGetResolved = JsonConvert
						.DeserializeObject<ResolvedBenchmarkDeserializer>(ResolveBenchmarkIcsService(benchmarksTogether, tickersToGet));
					if (deserializedGetResolved != null)
					{
						// The backend result fully replaces the direct result rather than being
						// merged with it.
						getResolved = deserializedGetResolved.ResolvedBenchmarks;
					}
					else
					{
						Log.ErrorFormat("Benchmark Resolution Service Returned: '{0}' for benchmarks: {1} and tickers: {2}", getResult, benchmarksTogether, tickersToGet);
						getResolved = Enumerable.Empty<ResolvedBenchmark>().ToList();
					}

				}
				resolved.AddRange(getResolved);
			}

			// Everything gathered here is cached, including the empty-ticker rows and rows from
			// both sources. For keys that are already cached, the existing value is kept.
			_cache.CacheValues(resolved, this);

			return resolved;
		}

        /// <summary>
		/// Fetches all benchmarks in the requested menus
		/// </summary>
		/// <param name="menus">The requested benchmark menus</param>
		/// <returns>A collection of benchmarks in the specified menus</returns>
		public string FetchBenchmarkMenus(List<string> menus)
		{
			var menus_csv = string.Join(",", menus.ToArray());
            var param = new IcsFetcherLight.ThirdPipeRequestParameter(
					ParameterType_t.Function,
					"GETBENCHMARKLIST",
					menus_csv);

			IResponse response = null;
			// The response is assigned inside the timed action. The third delegate then reads its
			// chain header for the log entry.
			_loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey).TimeAction<ThirdPipeCall>(
				LoggingConstants.ThirdPipe,
				() => response = IcsFetcherWrapper.ThirdPipeWrapper.ResolveBenchmarks(new[] { param }),
				() => new ThirdPipeCall(LoggingConstants.ResolveBenchmark, response.GetHeaderValue(LoggingConstants.ChainIdKey)));
            
            if (response.RequestSucceeded())
			{
				return response.DataAsString;
			}

			// Any data feed failure sets this flag on the startup timer. This method never clears
			// it.
			_timer.IsThirdPipeFailing = true;
			var msg =
				$"TORVOZO Third Pipe Request Failed: FetchBenchmarkMenus Code: {response.StatusCode} StatusText: {response.StatusText} Request-key: {response.GetHeaderValue("X-DataDirect-Request-Key")}";
			Log.Warn(msg);
			
			var service = GetServiceProtocol<FetchBenchmarkMenuResponse>();
			var benchmarkRequests = new FetchBenchmarkMenuRequest
			{
				Menus = menus_csv
			};

			var deserialized = service.Execute(benchmarkRequests);
			if (deserialized == null || deserialized.Status != IcsServiceStatus.Success)
			{
				if(deserialized != null) 
				{
					msg = $"ICS Service Request 'FetchBenchmarkMenus' failed (This was the backup) Message: {deserialized.Message} Status: {deserialized.Status}";
				}
				else 
				{
					msg = $"ICS Service Request 'FetchBenchmarkMenus' failed (This was the backup).";
				}
				Log.Error(msg);
				// An empty string means both the data feed and the backend failed.
				return string.Empty;
			}

			return deserialized.MenuJson;
		}

		public List<string> TranslateWidgetBenchmarkIDs(List<int> itemTickers, BenchmarkMenus menus)
		{
			if (menus == null) throw new ArgumentNullException("menus");
			// The upgrade cache is filled from the given menus before any lookups are made.
			_upgradeCache.CacheLegacyIdWidgetDynamicBenchmarkIds(menus);

			var result = new List<string>();
			foreach (var id in itemTickers)
			{
				var benchmark = _upgradeCache.GetBenchmark(id);
				// Ids with no mapping are dropped, so the result can be shorter than itemTickers
				// and no longer lines up with it by position.
				if (!string.IsNullOrEmpty(benchmark))
				{
					result.Add(benchmark);
				}
			}
			return result;
		}

		public IEnumerable<ResolvedBenchmark> PredefinedBenchmark(List<string> tickers)
		{
			tickers = tickers.Distinct().ToList();
			if (!tickers.Any())
			{
				return Enumerable.Empty<ResolvedBenchmark>();
			}

			List<ResolvedBenchmark> resolvedBenchmarks;
			// Cache lookups for predefined use the literal Predefined id as the benchmark key.
			if (_cache.TryGetResolvedBenchmarks(tickers, new List<string> { PredefinedBenchmarkId }, out resolvedBenchmarks))
			{
				return resolvedBenchmarks;
			}

			var service = GetServiceProtocol<FetchPredefinedBenchmarkResponse>();
			var benchmarkRequests = new FetchPredefinedBenchmarkRequest
			{
				Tickers = string.Join(",", tickers.ToArray())
			};

			var deserialized = service.Execute(benchmarkRequests);
			// A missing response, a non-success status, or JSON starting with "null" counts as a
			// total failure. In that case every ticker is retried below.
			bool fullFailure = deserialized == null
				|| deserialized.Status != IcsServiceStatus.Success
				|| deserialized.PredefinedBenchmarkJson.StartsWith("null");

			var failedTickers = new List<string>();
			//if we didn't inmediately fail
			if (!fullFailure)
			{
				resolvedBenchmarks = JsonConvert.DeserializeObject<ResolvedBenchmarkDeserializer>(deserialized.PredefinedBenchmarkJson).ResolvedBenchmarks;

				//because sometimes these things just don't work, and SYVAREL will return a null array in its json result
				foreach (var bm in resolvedBenchmarks)
				{
					// Only null lists are normalized, and "@NA" entries are removed during
					// deserialization. So this mostly catches tickers whose list ended up empty.
					if (bm.ResolvedIDs == null
						|| bm.ResolvedIDs.Count == 0
						|| bm.ResolvedIDs.Contains("@NA"))
					{
						failedTickers.Add(bm.RelativeID);
					}
				}

				//we now have to remove the failed tickers from the list, and then call resolve predefined those ids
				if (failedTickers.Count > 0)
				{
					// Failed tickers are removed by RelativeID so that the retry can add them back
					// without duplicates.
					resolvedBenchmarks = resolvedBenchmarks.Where(x => !failedTickers.Contains(x.RelativeID)).ToList();
				}
			}
			else
			{
				resolvedBenchmarks = new List<ResolvedBenchmark>();
				// This points at the caller's distinct list, and it is passed straight into the
				// retry below.
				failedTickers = tickers;
			}

			//if there were any failures resolving the tickers, attempt to resolve them again through
			//the local market index.
			if (failedTickers.Count > 0)
			{
				// Failed tickers fall back to their local market index. That call caches those
				// rows under the localmarketindex key before DynamicID is changed.
				var failedResolutions = ResolveBenchmarks(new List<string> { LocalMarketIndexId }, failedTickers);
				foreach (var bm in failedResolutions)
				{
					// The rows are renamed so that callers and the cache below see them as
					// Predefined. The cache keys already stored under localmarketindex are strings
					// and are not affected by the rename.
					bm.DynamicID = PredefinedBenchmarkId;
				}
				resolvedBenchmarks.AddRange(failedResolutions);
			}

			_cache.CacheValues(resolvedBenchmarks, this);

			return resolvedBenchmarks;
		}



		public string DumpAllCachedBenchmarkResolutions()
		{
			// The cache serializes its opt-in dictionary through the array converter, so the
			// output is a list of key and value pairs.
			return JsonConvert.SerializeObject(_cache, Formatting.Indented);
		}



		/// <summary>
		/// Returns an empty string on failure, which the caller treats as the signal to use the
		/// backend.
		/// </summary>
		private string ResolveLocalMarketIndexDataDirect(string relativeIDs)
		{
			var parameters = new List<IcsFetcherLight.ThirdPipeRequestParameter>();
			parameters.Add(new IcsFetcherLight.ThirdPipeRequestParameter(ParameterType_t.Function,
				"LMIDB",
				"Price"));
			parameters.Add(new IcsFetcherLight.ThirdPipeRequestParameter(ParameterType_t.Function,
				"TICKERS",
				relativeIDs));

			IResponse response = null;
			_loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey).TimeAction<ThirdPipeCall>(
				LoggingConstants.ThirdPipe,
				() => response = IcsFetcherWrapper.ThirdPipeWrapper.ResolveBenchmarks(parameters),
				() => new ThirdPipeCall(LoggingConstants.ResolveBenchmark, response.GetHeaderValue(LoggingConstants.ChainIdKey)));

			if (!response.RequestSucceeded())
			{
				_timer.IsThirdPipeFailing = true;
				var msg =
					$"TORVOZO Third Pipe Request Failed: ResolveLocalMarketIndex Code: {response.StatusCode} StatusText: {response.StatusText} Request-key: {response.GetHeaderValue("X-DataDirect-Request-Key")}";
				Log.Warn(msg);
				return string.Empty;
			}

			return response.DataAsString;
		}

		/// <summary>
		/// This is the backend route for the local market index. It also returns an empty string on
		/// failure.
		/// </summary>
		private string ResolveLocalMarketIndexIcsService(string relativeIDs)
		{
			var service = GetServiceProtocol<FetchLocalMarketIndexResponse>();
			var benchmarkRequestLocalMarketIndex = new FetchLocalMarketIndexRequest
			{
				Tickers = relativeIDs
			};

			var deserialized = service.Execute(benchmarkRequestLocalMarketIndex);

			if (deserialized == null || deserialized.Status != IcsServiceStatus.Success)
			{
			    string systemErrMessage;
				if(deserialized != null) 
				{
					systemErrMessage = $"ICS Service Request 'Benchmark Local Market Index' failed (This was the backup) Message: {deserialized.Message} Status: {deserialized.Status}";
				}
				else 
				{
					systemErrMessage = $"ICS Service Request 'Benchmark Local Market Index' failed (This was the backup).";
				}
				Log.Error(systemErrMessage);
				return string.Empty;
			}

			return deserialized.LocalMarketIndexJson;
		}

		/// <summary>
		/// The direct feed is asked for every benchmark and ticker pair in one request, with both
		/// sides sent as comma lists.
		/// </summary>
		private string ResolveBenchmarkDataDirect(string benchmarks, string relativeIDs)
		{
			var parameters = new List<IcsFetcherLight.ThirdPipeRequestParameter>();
			parameters.Add(new IcsFetcherLight.ThirdPipeRequestParameter(ParameterType_t.Function,
				"REQUESTBMS",
				benchmarks));
			parameters.Add(new IcsFetcherLight.ThirdPipeRequestParameter(ParameterType_t.Function,
				"TICKERS",
				relativeIDs));

			IResponse response = null;
			_loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey).TimeAction<ThirdPipeCall>(
				LoggingConstants.ThirdPipe,
				() => response = IcsFetcherWrapper.ThirdPipeWrapper.ResolveBenchmarks(parameters),
				() => new ThirdPipeCall(LoggingConstants.ResolveBenchmark, response.GetHeaderValue(LoggingConstants.ChainIdKey)));

			if (!response.RequestSucceeded())
			{
				_timer.IsThirdPipeFailing = true;
				var msg =
					$"TORVOZO Third Pipe Request Failed: ResolveBenchmark Code: {response.StatusCode} StatusText: {response.StatusText} Request-key: {response.GetHeaderValue("X-DataDirect-Request-Key")}";
				Log.Warn(msg);
				return string.Empty;
			}

			return response.DataAsString;
		}

		/// <summary>
		/// This is the backend route for the remaining benchmarks. It also returns an empty string
		/// on failure.
		/// </summary>
		private string ResolveBenchmarkIcsService(string benchmarks, string relativeIDs)
		{
			var service = GetServiceProtocol<FetchBenchmarkResponse>();
			var benchmarkRequestFull = new FetchBenchmarkRequest
			{
				Benchmarks = benchmarks,
				Tickers = relativeIDs
			};

			var deserialized = service.Execute(benchmarkRequestFull);
			if (deserialized == null || deserialized.Status != IcsServiceStatus.Success)
			{
			    string systemErrMessage;
				if (deserialized != null)
				{
					systemErrMessage = $"ICS Service Request 'ResolveBenchmarks' failed (This was the backup) Message: {deserialized.Message} Status: {deserialized.Status}";
				}
				else {
					systemErrMessage = $"ICS Service Request 'ResolveBenchamrks' failed (This was the backup).";
				}
				Log.Error(systemErrMessage);
				return string.Empty;
			}

			return deserialized.BenchmarkJson;
		}



		/// <summary>
		/// This wrapper mirrors the JSON shape: resolved rows sit under "result" and then
		/// "resolvedBMs".
		/// </summary>
		private class ResolvedBenchmarkDeserializer
		{
			//ics service gives us a response with a result field after calling TORVOZO through it
			[JsonProperty("result")]
			public ActualResolvedBenchmarks Benchmarks { get; set; }

			public List<ResolvedBenchmark> ResolvedBenchmarks
			{
				get { return Benchmarks.ResolvedBenchmarks; }
			}

			public class ActualResolvedBenchmarks
			{
				private List<ResolvedBenchmark> _resolvedBenchmarks;

				[JsonProperty("resolvedBMs")]
				public List<ResolvedBenchmark> ResolvedBenchmarks
				{
					get { return _resolvedBenchmarks; }
					// Normalization happens during deserialization, so every list that comes out
					// has non-null ResolvedIDs with no NA.Val entries.
					set
					{
						_resolvedBenchmarks = value;
						foreach (var toClean in _resolvedBenchmarks)
						{
							if (toClean.ResolvedIDs == null)
								toClean.ResolvedIDs = Enumerable.Empty<string>().ToList();

							toClean.ResolvedIDs.RemoveAll(x => x == NA.Val);
						}
					}
				}
			}

		}
	}

	[JsonObject(MemberSerialization.OptIn)]
	class BenchmarkResolutionCache
	{
		/// <summary>
		/// The dictionary is concurrent because CacheValues starts background tasks that write to
		/// it while other callers are reading.
		/// </summary>
		[JsonConverter(typeof(Core.Serialization.Json.DictionaryAsArrayConverter<BenchmarkCacheKey, List<string>>))]
		[JsonProperty("Cache")]
		private System.Collections.Concurrent.ConcurrentDictionary<BenchmarkCacheKey, List<string>> _cache = new System.Collections.Concurrent.ConcurrentDictionary<BenchmarkCacheKey,List<string>>();

		/// <summary>
		/// declaring a separate default constructor that json.net can use for deserialization
		/// Serialization and Deserialization has to work together to see new properties so we have to increate
		/// the build number to start using this feature so as not to break roaming users
		/// </summary>
		[JsonConstructor]
		internal BenchmarkResolutionCache()
		{
		}
		
		/// <summary>
		/// Attempts to retrieve resolved benchmarks for all tickers requested for the given list of benchmarks
		/// </summary>
		/// <param name="identifiers">The tickers to resolve [may not be null nor empty]</param>
		/// <param name="benchmarks">The dynamic Benchmarks to resolve</param>
		/// <param name="resolvedBenchmarks">The resolved benchmarks that were in the cache. If this method returns false it will be null.</param>
		/// <returns>True if all tickers were found for the given benchmarks, false if even one is missing</returns>
		internal bool TryGetResolvedBenchmarks(List<string> identifiers, List<string> benchmarks, out List<ResolvedBenchmark> resolvedBenchmarks)
		{
			var resolvedResult = new List<ResolvedBenchmark>();
			// Keys are the cross product of ids and benchmarks. For example, 2 ids and 1 benchmark
			// give 2 keys. If either list is empty there are no keys, and the method reports a
			// miss.
			var allKeys = identifiers.SelectMany(bm => benchmarks, (x, bm) => new BenchmarkCacheKey(x, bm));

			if (!allKeys.Any())
			{
				resolvedBenchmarks = null;
				return false;
			}

			foreach (var key in allKeys)
			{
				List<string> bms;
				// A single missing pair makes the whole lookup a miss, so partial results are
				// never returned.
				if (!_cache.TryGetValue(key, out bms))
				{
					resolvedBenchmarks = null;
					return false;
				}

				resolvedResult.Add(key.ToResolvedBenchmark(bms));
			}

			resolvedBenchmarks = resolvedResult;
			return true;
		}

		internal IEnumerable<ResolvedBenchmark> GetAllResolvedBenchmarks()
		{
			// Taking a snapshot with ToArray lets enumeration run while background tasks keep
			// adding entries.
			var all = _cache.ToArray();
			var result = new List<ResolvedBenchmark>();
			foreach (var item in all)
			{
				var key = item.Key;
				var bms = item.Value;
				result.Add(key.ToResolvedBenchmark(bms));
			}

			return result;
		}

		[JsonObject(MemberSerialization.OptIn)]
		private sealed class BenchmarkCacheKey : IEquatable<BenchmarkCacheKey>
		{
			[JsonProperty("ID")]
			private readonly string _id;
			[JsonProperty("Benchmark")]
			private readonly string _benchmark;

			/// <summary>
			/// Keys with the same id and benchmark produce the same hash, which the dictionary
			/// needs for lookups to match.
			/// </summary>
			public override int GetHashCode()
			{
				// Multiplying integral prime numbers interferes with this hash code method, string.getHashCode, returning
				// the same value.
#pragma warning disable FDS5007 // IDE0070: Use 'XOR' operator => This hash code method has NO interference with string.getHashCode.
				return _id.GetHashCode() ^ _benchmark.GetHashCode();
#pragma warning restore FDS5007 // IDE0070: Use 'XOR' operator
			}

			public bool Equals(BenchmarkCacheKey other)
			{
				if (other == null)
				{
					return false;
				}

				//shit you can do in c# blows my damn mind >.<
				if (ReferenceEquals(this, other))
				{
					return true;
				}

				// Equality is case-sensitive string equality on both fields.
				return _id.Equals(other._id)
					&& _benchmark.Equals(other._benchmark);
			}

			public override bool Equals(object other)
			{
				if (other == null) { return false; }

				//shit you can do in c# blows my damn mind >.<
				if (ReferenceEquals(this, other))
				{
					return true;
				}

				return Equals(other as BenchmarkCacheKey);
			}

			/// <summary>
			/// declaring a separate default constructor that json.net can use for deserialization
			/// </summary>
			[JsonConstructor]
			private BenchmarkCacheKey() { }
			
			internal BenchmarkCacheKey(string id, string benchmark)
			{
				_id = id;
				_benchmark = benchmark;
			}

			internal ResolvedBenchmark ToResolvedBenchmark(List<string> bms)
			{
				return new ResolvedBenchmark
				{
					DynamicID = _benchmark,
					RelativeID = _id,
					ResolvedIDs = bms
				};
			}
		}

		internal void CacheValues(IEnumerable<ResolvedBenchmark> resolved, IBenchmarkResolutionService bmService)
		{
			//we cache the results with the original string as a key, not the array string, so then we can get the
			//direct hits each time to allow partials to work
			foreach (var item in resolved)
			{
				var key = new BenchmarkCacheKey(item.RelativeID, item.DynamicID);
				// TryAdd keeps the first value stored for a key, so later resolutions for the same
				// pair never replace it.
				_cache.TryAdd(key, item.ResolvedIDs);
			}

			//for every single identifier that was requested, if the implicit self benchmark was not
			//requested for it, we have to ask for it so that local market indexes are cached at startup
			//This was changed to eliminate browse around time on charts, and wasn't originally an intentional behavior
			foreach (var id in resolved.Select(x => x.RelativeID).Distinct())
			{
				var key = new BenchmarkCacheKey(id, BenchmarkResolutionService.LocalMarketIndexId);

				//if we don't have it cached, request it do so now
				if (!_cache.ContainsKey(key))
				{
                    // Each task calls back into ResolveBenchmarks and does not wait. Those calls
                    // run CacheValues again. When that finds the key already present, no further
                    // task is started for the id.
                    var task = new System.Threading.Tasks.Task(() => bmService.ResolveBenchmarks(new List<string> { BenchmarkResolutionService.LocalMarketIndexId }, new List<string> { id }));
                    task.Start(System.Threading.Tasks.TaskScheduler.Default);
				}
			}
		}

	}
}
#pragma warning restore 1591
