/*
 * Wraps a calculation data item in two data sources, one intraday and one historical, and sends
 * each request to the source that matches the requested frequency. Ticker, intraday
 * transformations and parent go to both sources, but series transformations go only to the
 * historical one. RequestUpdate records the chosen source and ProcessUpdate passes the response to
 * it and then clears it, so the two calls must be paired in that order. Events from either source
 * are re-raised with their original sender. Changing the ticker or the transformations, or
 * starting a request, first cancels real-time requests on both sources.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
	public class CalculationDataSourceManager : IDataSourceManager
	{
		readonly CalculationDataItemDefinition _dataItemDefinition;

		public IDataItemDefinition AbsoluteDataItemDefinition
		{
			get
			{
				var result = _dataItemDefinition;
				Contract.Ensures(result != null);
				return result;
			}
		}

		public string Ticker { get; private set; }

		public void SetTicker(string ticker)
		{
			Contract.Requires(ticker != null);

			// Cancelling comes first, so requests opened under the previous ticker end before
			// either source switches to the new one.
			CancelAllRealTimeSubscriptions();

			Ticker = ticker;

			_intradayDataSource.SetTicker(ticker);
			_historicalDataSource.SetTicker(ticker);
		}

		/// <summary>
		/// Stays null until ApplyIntradayTransformation has run, while the getter's postcondition
		/// expects a non-null value; read it only after a transformation has been applied.
		/// </summary>
		IEnumerable<IIntradayTransformation> _intradayTransformations;

		public IEnumerable<IIntradayTransformation> IntradayTransformations
		{
			get
			{
				var result = _intradayTransformations;
				Contract.Ensures(result != null);
				return result;
			}
		}

		public void ApplyIntradayTransformation(IEnumerable<IIntradayTransformation> trans)
		{
			Contract.Requires(trans != null);

			CancelAllRealTimeSubscriptions();

			_intradayTransformations = trans;

			// Both sources get the same sequence, so intraday and historical data are transformed
			// alike.
			_historicalDataSource.SetTransformations(trans);
			_intradayDataSource.SetTransformations(trans);
		}

		/// <summary>
		/// Only the historical source takes series transformations; the intraday source keeps
		/// whatever it was built with.
		/// </summary>
		public void SetSeriesTransformations(IReadOnlySeriesTransformationsList seriesTransformations)
		{
			_historicalDataSource.SetSeriesTransformations(seriesTransformations);
		}

		/// <summary>
		/// Read once from the definition in the constructor and passed to the matching source;
		/// later changes to the definition do not reach them.
		/// </summary>
		public readonly FrequencySetting IntradayCalculationFrequency;
		public readonly FrequencySetting HistoricalCalculationFrequency;

		CalculationIntradayDataSource _intradayDataSource;

		CalculationHistoricalDataSource _historicalDataSource;

		/// <summary>
		/// Set by RequestUpdate and cleared by ProcessUpdate; null means no request is waiting for
		/// its response.
		/// </summary>
		CalculationDataSource _currentlyUsedDataSource;

		public CalculationDataSourceManager(CalculationDataItemDefinition dataItemDefinition, ICS_State state, bool isTransformable)
		{
			Contract.Requires(dataItemDefinition != null);
			Contract.Requires(state != null);

			_dataItemDefinition = dataItemDefinition;

			IntradayCalculationFrequency = _dataItemDefinition.IntradayCalculationFrequency;
			HistoricalCalculationFrequency = _dataItemDefinition.HistoricalCalculationFrequency;

			_intradayDataSource = new CalculationIntradayDataSource(dataItemDefinition.Intraday, dataItemDefinition.Transformation, IntradayCalculationFrequency, dataItemDefinition.Types, state, isTransformable);
			_historicalDataSource = new CalculationHistoricalDataSource(dataItemDefinition.Historical, dataItemDefinition.Transformation, HistoricalCalculationFrequency, dataItemDefinition.Types, state, isTransformable);

			_currentlyUsedDataSource = null;

			// Both sources feed one DataSourceUpdated event, so subscribers tell them apart by
			// sender. The two FQL item events exist only on the historical source.
			_intradayDataSource.DataSourceUpdated += RaiseDataSourceUpdated;
			_historicalDataSource.DataSourceUpdated += RaiseDataSourceUpdated;
			_historicalDataSource.SubstitutedFqlItemUpdated += RaiseSubstitutedFqlItemUpdated;
			_historicalDataSource.TransformationAppliedFqlItemUpdated += RaiseTransformationAppliedeUpdated;
		}

		public void SetParent(ICS_Object parent)
		{
			_intradayDataSource.SetParent(parent);
			_historicalDataSource.SetParent(parent);
		}

		public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter pars)
		{
			Contract.Requires(fqlRequests != null);
			Contract.Requires(pars != null);

			CancelAllRealTimeSubscriptions();

			// Any frequency type other than Intraday, for example a daily one, is routed to the
			// historical source.
			if (pars.Frequency.Type == FrequencyType.Intraday)
			{
				_currentlyUsedDataSource = _intradayDataSource;
				_currentlyUsedDataSource.RequestUpdate(fqlRequests, pars);
			}
			else
			{
				_currentlyUsedDataSource = _historicalDataSource;
				_currentlyUsedDataSource.RequestUpdate(fqlRequests, pars);
			}
		}

		public void ProcessUpdate(DataRequestGroup fqlRequests)
		{
			Contract.Requires(fqlRequests != null);

			// A ProcessUpdate without a preceding RequestUpdate, or a second one for the same
			// request, does nothing because the field is already null.
			if (_currentlyUsedDataSource != null)
			{
				_currentlyUsedDataSource.ProcessUpdate(fqlRequests);
				_currentlyUsedDataSource = null;
			}
		}

		public void ProcessStandaloneUpdate(DataRequestGroup fqlRequests)
		{
			Contract.Requires(fqlRequests != null);

			// Behaves exactly like ProcessUpdate, including clearing the pending source.
			ProcessUpdate(fqlRequests);
		}

		public void CancelAllRealTimeSubscriptions()
		{
			_intradayDataSource.CancelRealTimeRequest();
			_historicalDataSource.CancelRealTimeRequest();
		}

		public event EventHandler<DataSourceUpdatedEventArgs> DataSourceUpdated;

		void RaiseDataSourceUpdated(object sender, DataSourceUpdatedEventArgs args)
		{
			// The handler is copied to a local, so an unsubscribe between the null check and the
			// call cannot leave a null delegate to invoke.
			var handler = DataSourceUpdated;

			if (handler != null)
				handler(sender, args);
		}

		public event EventHandler<TransformationAppliedFqlUpdatedEventArgs> TransformationAppliedFqlItemUpdated;

		void RaiseTransformationAppliedeUpdated(object sender, TransformationAppliedFqlUpdatedEventArgs args)
		{
			var handler = TransformationAppliedFqlItemUpdated;

			if (handler != null)
				handler(sender, args);
		}

		public event EventHandler<SubstitutedFqlUpdatedEventArgs> SubstitutedFqlItemUpdated;

		void RaiseSubstitutedFqlItemUpdated(object sender, SubstitutedFqlUpdatedEventArgs args)
		{
			var handler = SubstitutedFqlItemUpdated;

			if (handler != null)
				handler(sender, args);
		}

		bool _disposed;

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The only cleanup is cancelling real-time requests, and it runs only when called from
		/// Dispose. Later calls find the flag set and do nothing.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!_disposed)
			{
				if (disposing)
				{
					CancelAllRealTimeSubscriptions();
				}

				_disposed = true;
			}
		}
	}
}
