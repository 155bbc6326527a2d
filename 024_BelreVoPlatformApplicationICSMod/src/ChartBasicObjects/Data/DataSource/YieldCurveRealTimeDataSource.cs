/*
 * Streams live yield-curve points, one per tenor, into a chart data source. The constructor builds
 * an FQL pair from the original definitions: it keeps the X code and replaces the Y code with the
 * result of FqlUtils.GetYieldCurveIdFormula, then exposes the pair as the only requestable. That
 * requestable's RequestUpdate and ProcessUpdate fill parallel lists of tenors and ids.
 * SubscribeRealTimeUpdate turns these lists into yield points and creates one tenor source per
 * point; all of them add intraday requests to one shared DataRequestGroup, which a single
 * ExecuteAsync call runs. Each tick goes from a tenor source to the parent, which raises it as a
 * one-point MergeInto update.
 */
using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.General;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
	public class YieldCurveRealTimeDataSource : RealTimeDataSource
	{
		/// <summary>
		/// A new list is built on each read, but it always holds the same requestable instance.
		/// </summary>
		public override IEnumerable<IRequestable> Requestables
		{
			get
			{
				return new List<IRequestable> { _requestableIds };
			}
		}

		public YieldCurveRealTimeDataSource (IServiceProvider services, RealTimeDataItemDefinitions itemDefs, DataTypes types, string ticker, string targetCurrency, FqlDataItemDefinitions originalDataItemDefinitions) : base (services, itemDefs, types, ticker, targetCurrency)
		{
			var idsFqlCode = FqlUtils.GetYieldCurveIdFormula (originalDataItemDefinitions.Y.FqlCode);
			var yieldCurveSpreadDataItem = new FqlDataItemDefinitions (new FqlDataItemDefinition (originalDataItemDefinitions.X.FqlCode),
				new FqlDataItemDefinition (idsFqlCode));
			_requestableIds = new RealTimeYieldCurveRequestable (yieldCurveSpreadDataItem, ticker);
		}

		public override void SubscribeRealTimeUpdate (Type xdataType, Type ydataType, IList<IIntradayTransformation> trans)
		{
			Contract.Requires (xdataType != null);
			Contract.Requires (ydataType != null);
			Contract.Requires (trans != null);

			// Yield points are built on the first call and reused afterwards, so later id or tenor
			// results do not change the subscribed set. The requestable's ProcessUpdate must have
			// run before this, because ToYieldPoints enumerates the lists it fills.
			if (_yieldPoints == null) {
				_yieldPoints = _requestableIds.ToYieldPoints ();
			}

			if (!_itemDefs.IsValid || string.IsNullOrEmpty (_ticker)) {
				return;
			}

			// Tenor subscriptions use this fixed currency, not the target currency given to the
			// constructor.
			const string currency = "USD";

			var irg = new DataRequestGroup ();

			var tickerMetadataCache = Services.GetServiceOrThrow<TickerMetadataCache> ();
			// Metadata jobs are queued for every point id before the subscriptions are created.
			tickerMetadataCache.QueueTickerMetadataFetchJobs (_yieldPoints.Select (yp => yp.Id));

			foreach (var yp in _yieldPoints) {
				// Each call creates and subscribes new tenor sources. They all share irg, so their
				// requests go out together in the ExecuteAsync call below.
				var spread = new TenorRealTimeDataSource (Services, _itemDefs, _dataTypes, currency, yp, irg);
				spread.YieldCurveRealTimeTickReceived += OnYieldCurveRealTimeTickReceived;
				spread.SubscribeRealTimeUpdate (xdataType, ydataType, trans);
			}
			_dataFetcher.ExecuteAsync (irg);
		}

		private void OnYieldCurveRealTimeTickReceived (object sender, YieldCurveRealTimeTickEventArgs e)
		{
			// A tick becomes a single point with the tenor as X and the last value as Y, raised
			// with the MergeInto update type.
			var points = new List<DataPoint> {
				new DataPoint (
					ResultData<double>.Create (e.Tenor, false, false),
					ResultData<double>.Create (e.Value, false, false))
			};

			RaiseDataSourceUpdated (this, new RealTimeDataSourceUpdatedEventArgs (points, DataSourceUpdatedType.MergeInto));
		}

		private IList<YieldPoint> _yieldPoints = null;
		private readonly RealTimeYieldCurveRequestable _requestableIds;

		private sealed class TenorRealTimeDataSource : RealTimeDataSource
		{
			public event EventHandler<YieldCurveRealTimeTickEventArgs> YieldCurveRealTimeTickReceived;
			private readonly YieldPoint _yp;
			private readonly DataRequestGroup _drg;

			/// <summary>
			/// The point id is passed to the base as its ticker.
			/// </summary>
			public TenorRealTimeDataSource (IServiceProvider services, RealTimeDataItemDefinitions itemDefs, DataTypes types, string targetCurrency, YieldPoint yp, DataRequestGroup drg) : base (services, itemDefs, types, yp.Id, targetCurrency)
			{
				_yp = yp;
				_drg = drg;
			}

			public override void SubscribeRealTimeUpdate (Type xdataType, Type ydataType, IList<IIntradayTransformation> trans)
			{
				Contract.Requires (xdataType != null);
				Contract.Requires (ydataType != null);
				Contract.Requires (trans != null);

				_DebugConsoleOut ("subscribing");
				// Start and end are both now and the frequency is every tick; HandleRealTimeTick
				// receives the results.
				var areq = new IntradayRequest (_yp.Id,
					_targetCurrency,
					RealTimeDataItemDefinitions.GetIntradayFieldInfo (_itemDefs),
					IntradayDateTime.Now,
					IntradayDateTime.Now,
					new IntradayFrequency (IntradayFrequencyUnit.AllTicks, 1),
					false,
					HandleRealTimeTick);
				_drg.AddRequest (areq);
			}

			/// <summary>
			/// Because of the DEBUG condition, calls to this method, including evaluation of their
			/// arguments, are removed from builds without that symbol.
			/// </summary>
			[System.Diagnostics.Conditional ("DEBUG")]
			private static void _DebugConsoleOut (string message)
			{
				System.Diagnostics.Debugger.Log (0, "info", message);
			}

			private void HandleRealTimeTick (RTResult result)
			{
				// Error results and empty results raise nothing. Otherwise the first LAST_1 value
				// is used, and First requires at least one such entry.
				if (result.Error || !result.Any ()) {
					return;
				}

				var last = result.GetResultsOf<double> ("LAST_1").First ().Value;
				RaiseYieldCurveRealTimeTickReceived (new YieldCurveRealTimeTickEventArgs (_yp.Tenor, last));
			}

			private void RaiseYieldCurveRealTimeTickReceived (YieldCurveRealTimeTickEventArgs args)
			{
				_DebugConsoleOut ("raising tick. Last value = " + args.Value);
				var handler = YieldCurveRealTimeTickReceived;
				if (handler != null) {
					handler (this, args);
				}
			}
		}

		private sealed class YieldPoint
		{
			public double Tenor {
				get;
				private set;
			}

			public string Id {
				get;
				private set;
			}

			public YieldPoint (double tenor, string id)
			{
				Tenor = tenor;
				Id = id;
			}
		}

		private class YieldCurveRealTimeTickEventArgs : EventArgs
		{
			public double Tenor {
				get;
				private set;
			}

			public double Value {
				get;
				private set;
			}

			public YieldCurveRealTimeTickEventArgs (double tenor, double value)
			{
				Tenor = tenor;
				Value = value;
			}
		}

		private sealed class RealTimeYieldCurveRequestable : IRequestable
		{
			public RealTimeYieldCurveRequestable (FqlDataItemDefinitions defs, string ticker)
			{
				_dataItemDefinitions = defs;
				_ticker = ticker;
			}

			/// <summary>
			/// Ids and tenors are paired by position and cut to the shorter list; for 5 tenors and
			/// 4 ids, 4 points come out. Pairs in which either the id or the tenor is NA are
			/// skipped.
			/// </summary>
			public IList<YieldPoint> ToYieldPoints ()
			{
				IList<YieldPoint> result = new List<YieldPoint> ();

				var ids = _ids.GetEnumerator ();
				var tenors = _tenors.GetEnumerator ();
				while (ids.MoveNext () && tenors.MoveNext ()) {
					if (ids.Current != NA.Val && tenors.Current != NA.Val) {
						result.Add (new YieldPoint (tenors.Current, ids.Current));
					}
				}
				return result;
			}

			public void RequestUpdate (FqlGroup fqlRequests, DataSourceParameter pars)
			{
				var parsed = Utilities.ParseFqlDefinitions (_dataItemDefinitions, pars);
				_tenorsRequest = new FqlRequest (_ticker, parsed.X.FqlCode);
				_idsRequest = new FqlRequest (_ticker, parsed.Y.FqlCode);
				fqlRequests.AddRequest (_tenorsRequest);
				fqlRequests.AddRequest (_idsRequest);
			}

			public void ProcessUpdate (FqlGroup fqlRequests)
			{
				// Both lists are rebuilt from the group's results, with NaConvert turning each
				// entry into a string id or a double tenor; ToYieldPoints then pairs them.
				_ids = fqlRequests.GetResult (_idsRequest).Select (NaConvert.Convert<string>).ToList ();
				_tenors = fqlRequests.GetResult (_tenorsRequest).Select (NaConvert.Convert<double>).ToList ();
			}

			private readonly FqlDataItemDefinitions _dataItemDefinitions;
			private readonly string _ticker;

			private IList<string> _ids;
			private IList<double> _tenors;

			private FqlRequest _idsRequest;
			private FqlRequest _tenorsRequest;
		}
	}
}
