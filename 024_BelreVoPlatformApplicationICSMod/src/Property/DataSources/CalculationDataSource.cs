/*
 * Feeds each intraday update through a calculation object and re-raises the result, dropping
 * results that are null or NA. The calculation gets its base values from a separate source when
 * the definition has an initial-value definition. Otherwise it gets them from the intraday
 * source's own InitialValueUpdated event. Callers first call RequestUpdate and then ProcessUpdate
 * with the same DataRequestGroup. Both calls reach the base-value source, when there is one,
 * before the intraday source.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Property.Calculation;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    public class CalculationDataSource : ICanUpdateSource
    {
        private readonly CalculationSourceDefinition _calculationDefinition;
        /// <summary>
        /// Null when the definition has no initial-value definition; base values then come from
        /// _intradaySource.InitialValueUpdated instead.
        /// </summary>
        private readonly ICanUpdateSource _initialValueSource;
        private readonly IntradayDataSource _intradaySource;
        /// <summary>
        /// Receives base values through SetBaseValues and turns each intraday value into a single
        /// result through CalculateData.
        /// </summary>
        private readonly CalculationBase _transformation;
        private readonly IDateResolutionService _dateResolution;
        private bool _disposed;

        public CalculationDataSource(CalculationSourceDefinition def, IServiceProvider services, string ticker)
        {
            Contract.Requires(def != null);
            Contract.Requires(ticker != null);
            Contract.Requires(services != null);
            _dateResolution = services.GetServiceOrThrow<IDateResolutionService>();
            _calculationDefinition = def;
            if (def.InitialValueDefinition == null)
            {
                _initialValueSource = null;
            }
            else
            {
                _initialValueSource = DataSourceFactory.CreateDataSource(def.InitialValueDefinition, ticker);
                _initialValueSource.ValueUpdated += OnInitialValueDataUpdated;
            }

            _intradaySource = new IntradayDataSource(def.IntradayDefinition, services, ticker);
            _intradaySource.ValueUpdated += OnIntradayDataUpdate;

            // This subscribes only when there is no separate base source, so base values come from
            // exactly one event.
            if (_initialValueSource == null)
                _intradaySource.InitialValueUpdated += OnInitialValueDataUpdated;

            _transformation = CalculationFactory.CreateCalculation(def.Transformation);
        }

        public void RequestUpdate(DataSourceParameter dsp, DataRequestGroup group)
        {
            Contract.Requires(dsp != null);
            Contract.Requires(group != null);

            if (_initialValueSource != null)
                _initialValueSource.RequestUpdate(dsp, group);

            // For Historical frequency, intraday data is requested only when the end date is at or
            // past the latest date. That request is narrowed to a Latest-to-Latest tick request.
            // An earlier end date means only the base source is asked. Other frequency types pass
            // dsp through unchanged.
            if (dsp.Frequency.Type==FrequencyType.Historical)
            {
                if (_dateResolution.IsDateLaterThanOrEqualToLatest(dsp.EndDate))
                {
                    var limitedDate = new ContextRelativeDate(ContextRelativeDateEnum.Latest);
                    _intradaySource.RequestUpdate(dsp.With(sd: limitedDate, ed:limitedDate, freq:FrequencySetting.Ticks), group);
                }
            }
            else
                _intradaySource.RequestUpdate(dsp, group);
        }

        public void ProcessUpdate(DataRequestGroup group)
        {
            Contract.Requires(group != null);

            if (_initialValueSource != null)
                _initialValueSource.ProcessUpdate(group);

            _intradaySource.ProcessUpdate(group);
        }

        public void CancelRealTimeSubscription()
        {
            _intradaySource.CancelRealTimeSubscription();
        }

        public event EventHandler<ValueUpdatedEventArg> ValueUpdated;

        private void RaiseValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            EventHandler<ValueUpdatedEventArg> handler = ValueUpdated;
            if (handler != null)
                handler(sender, args);
        }

        private void OnInitialValueDataUpdated(object sender, ValueUpdatedEventArg args)
        {
            // A null value never reaches SetBaseValues.
            if (args.Value == null)
                return;
            _transformation.SetBaseValues(args.Value);
        }

        private void OnIntradayDataUpdate(object sender, ValueUpdatedEventArg args)
        {
            // A null or NA result raises nothing, so subscribers see no update rather than an NA
            // value; a usable result is wrapped as a one-item sequence.
            var intradayData = _transformation.CalculateData(args.Value);
            if (intradayData == null || intradayData.Value == NA.Val)
                return;
            RaiseValueUpdated(this, new ValueUpdatedEventArg(SingletonEnumerable.Create(intradayData)));
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Repeated calls do nothing after the first. Handlers are removed before each sub-source
        /// is disposed, so a disposed source cannot call back into this object.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;

            if (disposing)
            {
                if (_initialValueSource != null)
                {
                    _initialValueSource.ValueUpdated -= OnInitialValueDataUpdated;
                    _initialValueSource.Dispose();
                }

                if (_intradaySource != null)
                {
                    _intradaySource.ValueUpdated -= OnIntradayDataUpdate;
                    _intradaySource.Dispose();
                }
            }

            _disposed = true;
        }
    }
}
