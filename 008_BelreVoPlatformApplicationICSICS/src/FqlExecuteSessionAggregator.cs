/*
 * Collects FqlExecuteSession objects and reports their count and summed duration, both of which
 * are serialized with the list. AggregateSessions builds an aggregator whose dispose handle calls
 * the fetcher's ClearFqlExecuteSessionAggregator, and it registers the aggregator on that fetcher.
 * Disposing the aggregator runs that clear step.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
	/// <summary>
	/// Holds a collection of every FqlExecuteSession that has transpired during its lifetime.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	public sealed class FqlExecuteSessionAggregator : IDisposable
	{
		/// <summary>
		/// A deserialized aggregator gets this empty action, so disposing it affects no fetcher.
		/// </summary>
		static readonly Action NoOpAction = () => { };

		readonly IDisposable _disposableHandle;
		[JsonProperty("Sessions")]
		readonly List<FqlExecuteSession> _sessions;
		[JsonProperty("SessionCount")]
		public int SessionCount => _sessions.Count;
		/// <summary>
		/// This is recomputed on each read by adding every session's Duration, starting from zero.
		/// For example, sessions of 2s and 3s give 5s, and an empty list gives TimeSpan.Zero.
		/// </summary>
		[JsonProperty("TotalSessionDuration")]
		public TimeSpan TotalSessionDuration => _sessions.Aggregate(TimeSpan.Zero,
			(totalDuration, session) => totalDuration.Add(session.Duration));
		public IEnumerable<FqlExecuteSession> Sessions => _sessions;

		public void AddSession(FqlExecuteSession session)
		{
			Contract.Requires(session != null);

			_sessions.Add(session);
		}

		/// <summary>
		/// The handle is created before registration, so the returned aggregator can always undo
		/// its own registration on Dispose.
		/// </summary>
		public static FqlExecuteSessionAggregator AggregateSessions(DataFetcher dataFetcher)
		{
			var aggregator = new FqlExecuteSessionAggregator(new DisposableHandle(dataFetcher.ClearFqlExecuteSessionAggregator));
			dataFetcher.SetFqlExecuteSessionAggregator(aggregator);

			return aggregator;
		}

		FqlExecuteSessionAggregator(IDisposable disposableHandle)
		{
			Contract.Requires(disposableHandle != null);

			_sessions = new List<FqlExecuteSession>();
			_disposableHandle = disposableHandle;
		}

		[JsonConstructor]
		FqlExecuteSessionAggregator() : this(new DisposableHandle(NoOpAction))
		{
		}

		public void Dispose()
		{
			_disposableHandle.Dispose();
		}
	}
}
