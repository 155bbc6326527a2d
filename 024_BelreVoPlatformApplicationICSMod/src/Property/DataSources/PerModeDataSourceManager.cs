/*
 * Combines an optional initial source and an optional calculation source for one mode, and
 * forwards both sources' ValueUpdated events as its own. Before a request is passed on, its start
 * and end dates are rewritten from the definition's variable mappings and the request's Variables.
 * RequestUpdate, ProcessUpdate and cancellation each reach the initial source first and the
 * calculation source second. When the definition has neither sub-definition, nothing is requested
 * and nothing is raised.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    public class PerModeDataSourceManager : ICanUpdateSource
    {
        /// <summary>
        /// These keys are looked up in the definition's variable mapping, not in the request's
        /// Variables directly.
        /// </summary>
        private const string StartDateKey = "Start Date";
        private const string EndDateKey = "End Date";
        private const string StartTimeKey = "Start Time";
        private const string EndTimeKey = "End Time";

        private readonly FdsChartPropertyPerModeDataSourceDefinition _definition;
        private readonly ICanUpdateSource _initialSource;
        /// <summary>
        /// Null when the definition has no calculation definition.
        /// </summary>
        private readonly CalculationDataSource _stitchingDataSource;

        private bool _disposed;

        public PerModeDataSourceManager(FdsChartPropertyPerModeDataSourceDefinition definition, IServiceProvider services, string ticker)
        {
            Contract.Requires(definition != null);
            Contract.Requires(ticker != null);
            Contract.Requires(services != null);

            _definition = definition;
            _initialSource = definition.InitialDefinition == null ? null : DataSourceFactory.CreateDataSource(definition.InitialDefinition, ticker);
            _stitchingDataSource = definition.CalculationDefinition == null ? null : new CalculationDataSource(definition.CalculationDefinition, services, ticker);

            if (_initialSource != null)
                _initialSource.ValueUpdated += OnSubSourcesValueUpdated;

            if (_stitchingDataSource != null)
                _stitchingDataSource.ValueUpdated += OnSubSourcesValueUpdated;
        }

        public void RequestUpdate(DataSourceParameter dsp, DataRequestGroup group)
        {
            Contract.Requires(dsp != null);
            Contract.Requires(group != null);
            // Both sub-sources receive the rewritten parameter.
            dsp = ReplaceAllVariablesInMapping(dsp);

            if (_initialSource != null)
                _initialSource.RequestUpdate(dsp, group);

            if (_stitchingDataSource != null)
                _stitchingDataSource.RequestUpdate(dsp, group);
        }

        public void ProcessUpdate(DataRequestGroup group)
        {
            Contract.Requires(group != null);

            if (_initialSource != null)
                _initialSource.ProcessUpdate(group);

            if (_stitchingDataSource != null)
                _stitchingDataSource.ProcessUpdate(group);
        }

        public void CancelRealTimeSubscription()
        {
            if (_initialSource != null)
                _initialSource.CancelRealTimeSubscription();

            if (_stitchingDataSource != null)
                _stitchingDataSource.CancelRealTimeSubscription();
        }

        public event EventHandler<ValueUpdatedEventArg> ValueUpdated;

        /// <summary>
        /// The start date and end date are replaced independently; a date with no mapping keeps its
        /// original value.
        /// </summary>
        private DataSourceParameter ReplaceAllVariablesInMapping(DataSourceParameter original)
        {
            Contract.Requires(original != null);
            var parameter = original;

            ContextRelativeDate newStartDate;
            if (ReplacementDate(StartDateKey, StartTimeKey, original.Variables, out newStartDate))
                parameter = parameter.With(sd: newStartDate);

            ContextRelativeDate newEndDate;
            if (ReplacementDate(EndDateKey, EndTimeKey, original.Variables, out newEndDate))
                parameter = parameter.With(ed: newEndDate);

            return parameter;
        }

        /// <summary>
        /// Returns false, with a null result, when dateVarName has no mapping. Otherwise the mapped
        /// name is looked up in varList and used as literal date text when no such variable exists.
        /// A mapped time is handled the same way and read as seconds. Example: "Start Time" maps to
        /// "T1" and T1 is "3600", giving a one-hour TimeSpan. A missing, empty or unconvertible
        /// time falls back to a date-only result, which still returns true.
        /// </summary>
        private bool ReplacementDate(string dateVarName, string timeVarName, IDictionary<string, string> varList, out ContextRelativeDate result)
        {
            string variableName;

            if (_definition.TryGetVariableMapping(dateVarName, out variableName))
            {
                string dateValue;
                // A mapped name that is not a variable is taken as the date text itself.
                if (!varList.TryGetValue(variableName, out dateValue))
                    dateValue = variableName;

                string timeVarMapping;

                if (_definition.TryGetVariableMapping(timeVarName, out timeVarMapping))
                {
                    string timeValue;
                    if (!varList.TryGetValue(timeVarMapping, out timeValue))
                        timeValue = timeVarMapping;

                    if (!string.IsNullOrEmpty(timeValue))
                    {
                        double seconds;
                        // A time value that converts to NA.Val is treated as unusable and falls
                        // through to the date-only result.
                        if ((seconds = NaConvert.Convert<double>(timeValue)) != NA.Val)
                        {
                            var timeStamp = TimeSpan.FromSeconds(seconds);
                            result = new ContextRelativeDate(dateValue, timeStamp);
                            return true;
                        }
                    }
                }

                result = new ContextRelativeDate(dateValue);
                return true;
            }
            result = null;
            return false;
        }

        private void RaiseValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            EventHandler<ValueUpdatedEventArg> handler = ValueUpdated;
            if (handler != null)
                handler(sender, args);
        }

        /// <summary>
        /// The sub-source is forwarded as sender, so subscribers can tell the initial source apart
        /// from the calculation source.
        /// </summary>
        private void OnSubSourcesValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            RaiseValueUpdated(sender, args);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs once, detaching the handler from each existing sub-source before disposing it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;

            if (disposing)
            {
                if (_initialSource != null)
                {
                    _initialSource.ValueUpdated -= OnSubSourcesValueUpdated;
                    _initialSource.Dispose();
                }

                if (_stitchingDataSource != null)
                {
                    _stitchingDataSource.ValueUpdated -= OnSubSourcesValueUpdated;
                    _stitchingDataSource.Dispose();
                }
            }

            _disposed = true;
        }
    }
}
