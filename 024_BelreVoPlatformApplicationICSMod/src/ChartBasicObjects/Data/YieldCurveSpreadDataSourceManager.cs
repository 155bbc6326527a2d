/*
 * Produces a spread curve on a yield curve chart. Whenever CurveBase or CurveAgainst reports
 * changed data points, it merges both curves' unscaled points by X and pushes their scaled
 * difference as one ReplaceAll update. The interface's request, update, transformation and cancel
 * members take their arguments and do nothing. The ticker is only stored, to look up the yield
 * unit that picks the scaling. Construction needs the state's chart to be a YieldCurveChart.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
	internal class YieldCurveSpreadDataSourceManager : IDataSourceManager
	{
		private Dictionary<string, YieldUnit> _yieldUnitsPerTicker;

		private string _ticker;

		private readonly YieldCurveSpreadDataItemDefinition _dataItemDefinition;
		private IEnumerable<IIntradayTransformation> _intradayTransformations = Enumerable.Empty<IIntradayTransformation>();
		private bool _isDisposed;
		private ICS_Data _curveBase;
		private ICS_Data _curveAgainst;

		public YieldCurveSpreadDataSourceManager(ICS_State state, YieldCurveSpreadDataItemDefinition definition)
		{
			Contract.Requires(null != state);

			// Any other chart type throws InvalidCastException, naming the type that was found.
			var yieldCurveChart = state.GetIcsChart() as YieldCurveChart;
			if (null == yieldCurveChart)
			{
				throw new InvalidCastException(string.Format("Must have a YieldCurveChart to create a YieldCurveSpreadDataSourceManager found: {0} instead.", state.GetIcsChart().Type));
			}
			_yieldUnitsPerTicker = yieldCurveChart.UnitsPerTicker;

			_dataItemDefinition = definition;
		}

		/// <summary>
		/// The finalizer passes false, so it only sets the flag and leaves the curves and their
		/// handlers alone.
		/// </summary>
		~YieldCurveSpreadDataSourceManager()
		{
			Dispose(false);
		}

		#region IDataSourceManager Members

		public string Ticker
		{
			get { return _ticker; }
		}

		public void SetTicker(string ticker)
		{
			Contract.Requires(ticker != null);

			_ticker = ticker;
		}

		public IDataItemDefinition AbsoluteDataItemDefinition
		{
			get
			{
				var result = _dataItemDefinition;
				Contract.Ensures(result != null);
				return result;
			}
		}

		public IEnumerable<IIntradayTransformation> IntradayTransformations
		{
			get
			{
				var result = _intradayTransformations;
				Contract.Ensures(result != null);
				return result;
			}
			private set { _intradayTransformations = value; }
		}

		public void ApplyIntradayTransformation(IEnumerable<IIntradayTransformation> trans)
		{
			// The argument is ignored, so IntradayTransformations stays the empty sequence set at
			// its declaration.
			Contract.Requires(trans != null);
		}

		public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter pars)
		{
			Contract.Requires(fqlRequests != null);
			Contract.Requires(pars != null);
		}

		public void ProcessUpdate(DataRequestGroup fqlRequests)
		{
			Contract.Requires(fqlRequests != null);
		}

		public void ProcessStandaloneUpdate(DataRequestGroup fqlRequests)
		{
			Contract.Requires(fqlRequests != null);
		}

		public void CancelAllRealTimeSubscriptions()
		{
		}

		public void SetSeriesTransformations(IReadOnlySeriesTransformationsList seriesTransformations) {}

		public event EventHandler<DataSourceUpdatedEventArgs> DataSourceUpdated;
		/// <summary>
		/// Add and remove discard the handler, so subscribers to this event and to
		/// SubstitutedFqlItemUpdated are never called.
		/// </summary>
		public event EventHandler<TransformationAppliedFqlUpdatedEventArgs> TransformationAppliedFqlItemUpdated
		{
			add { }
			remove { }
		}

		public event EventHandler<SubstitutedFqlUpdatedEventArgs> SubstitutedFqlItemUpdated
		{
			add { }
			remove { }
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			if (_isDisposed) return;

			if (disposing)
			{
				// Assigning null through the setters unhooks this object from each curve's
				// DataPointsChanged.
				CurveBase = null;
				CurveAgainst = null;
			}

			_isDisposed = true;
		}

		#endregion

		private void PushData(IEnumerable<DataPoint> newData)
		{
			if (null != DataSourceUpdated)
			{
				// Every push replaces all points at once, so subscribers get the whole spread
				// again rather than a delta.
				DataSourceUpdated(this, new DataSourceUpdatedEventArgs(DataSourceUpdatedType.ReplaceAll, _dataItemDefinition.Types, newData));
			}
		}

		public ICS_Data CurveBase
		{
			private get { return _curveBase; }
			set
			{
				// The old curve is unhooked before the new one is stored, so assigning the same
				// curve twice still leaves one subscription.
				if (null != _curveBase)
				{
					_curveBase.DataPointsChanged -= OnCurveDataPointsChanged;
				}
				_curveBase = value;
				if (null != _curveBase)
				{
					_curveBase.DataPointsChanged += OnCurveDataPointsChanged;
				}
			}
		}

		public ICS_Data CurveAgainst
		{
			private get { return _curveAgainst; }
			set
			{
				if (null != _curveAgainst)
				{
					_curveAgainst.DataPointsChanged -= OnCurveDataPointsChanged;
				}
				_curveAgainst = value;
				if (null != _curveAgainst)
				{
					_curveAgainst.DataPointsChanged += OnCurveDataPointsChanged;
				}
			}
		}

		private void OnCurveDataPointsChanged(object sender, DataPointsChangedEventArgs args)
		{
			// Both curves must be assigned before either raises. The handler reads both and
			// recomputes the whole spread whichever curve changed, ignoring the event arguments.
			var baseData = CurveBase.GetUnscaledDataPoints();
			var against = CurveAgainst.GetUnscaledDataPoints();

			var spreadData = ApplySpreadTransformation(baseData, against);
			PushData(spreadData);
		}

		#region SPREAD CALCULATION
		/// <summary>
		/// Walks both inputs as a merge, so each must be sorted ascending by X. Each input is also
		/// enumerated twice, once for X values and once by enumerator.
		/// </summary>
		private IEnumerable<DataPoint> ApplySpreadTransformation(IEnumerable<DataPoint> baseData, IEnumerable<DataPoint> against)
		{
			IList<DataPoint> pointsToReturn = new List<DataPoint>();

			var baseXValues = baseData.Select(dpb => dpb.X.ValueAs<double>());
			var againstXValues = against.Select(dpa => dpa.X.ValueAs<double>());

			// Union drops X values that are exactly equal, so an X present in both curves appears
			// once.
			var union = baseXValues.Union(againstXValues);
			var orderedUniqueXValues = union.OrderBy(x => x);
			if (!orderedUniqueXValues.Any()) return Enumerable.Empty<DataPoint>();

			var baseEnumerator = baseData.GetEnumerator();
			var againstEnumerator = against.GetEnumerator();
			var anyMoreBaseData = baseEnumerator.MoveNext();
			var anyMoreAgainstData = againstEnumerator.MoveNext();
			// Example: base X {1,2}, against X {2,3} give ordered X {1,2,3}. At 1 the against X is
			// ahead, so base advances and 1 gets NA. At 2 both match and a spread is added. At 3
			// base is exhausted, so 3 gets NA.
			foreach (var distinctOrderedXValue in orderedUniqueXValues)
			{
				// Once either input runs out, every remaining X gets NA because no pair can be
				// formed.
				if (!anyMoreBaseData || !anyMoreAgainstData)
				{
					pointsToReturn.Add(new DataPoint(distinctOrderedXValue, (double) NA.Val));
					continue;
				}

				var dpbX = anyMoreBaseData ? baseEnumerator.Current.X.ValueAs<double>() : NA.Val;
				var dpaX = anyMoreAgainstData ? againstEnumerator.Current.X.ValueAs<double>() : NA.Val;

				if (dpbX.AlmostEqual(distinctOrderedXValue) && dpaX.AlmostEqual(distinctOrderedXValue))
				{
					var baseYValue = baseEnumerator.Current.Y.ValueAs<double>();
					var againstYValue = againstEnumerator.Current.Y.ValueAs<double>();
					double spreadCurveY;
					// A missing value on either side makes the spread NA instead of a difference
					// involving NA.
					if (baseYValue == NA.Val || againstYValue == NA.Val)
					{
						spreadCurveY = NA.Val;
					}
					else
					{
						YieldUnit currentUnit;
						double multiplier = 100.0;
						// Units default to a multiplier of 100 and become 1 only for Basis. Base
						// 4.25 against 3.75 gives 50, or 0.5 in Basis.
						if (_yieldUnitsPerTicker.TryGetValue(_ticker, out currentUnit))
						{
							multiplier = currentUnit == YieldUnit.Basis ? 1.0 : 100.0;
						}

						spreadCurveY = multiplier*(baseYValue - againstYValue);
					}

					// The point reuses the base curve's X ResultData rather than the union's
					// double.
					pointsToReturn.Add(new DataPoint(baseEnumerator.Current.X, spreadCurveY));

					anyMoreBaseData = baseEnumerator.MoveNext();
					anyMoreAgainstData = againstEnumerator.MoveNext();
				}
				else if (dpbX > distinctOrderedXValue)
				{
					// Base is ahead, so only the against curve has this X; against advances and
					// the X gets NA.
					anyMoreAgainstData = againstEnumerator.MoveNext();
					pointsToReturn.Add(new DataPoint(distinctOrderedXValue, (double) NA.Val));
				}
				else if (dpaX > distinctOrderedXValue)
				{
					// Against is ahead, so only the base curve has this X; base advances and the X
					// gets NA.
					anyMoreBaseData = baseEnumerator.MoveNext();
					pointsToReturn.Add(new DataPoint(distinctOrderedXValue, (double) NA.Val));
				}
				else
				{
					// Both current X values lie below this X without matching it, so both advance
					// and no point is added for this X.
					anyMoreBaseData = baseEnumerator.MoveNext();
					anyMoreAgainstData = againstEnumerator.MoveNext();
				}
			}

			return pointsToReturn;
		}
		#endregion
	}
}
