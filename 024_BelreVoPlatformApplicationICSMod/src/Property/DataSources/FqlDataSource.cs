namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Text;

    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
    using BelreVo.Platform.Application.ICS.Model.Property.Definition;

    /// <summary>
    /// This class represents a DataSource which retrieves values from the FQL service.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class FqlDataSource : ICanUpdateSource, IDisposable
    {
        /// <summary>
        /// Holds the FQL definition the data is retrieved from 
        /// </summary>
        private readonly FqlDefinition _fqlDefinition;

        /// <summary>
        /// Holds the ticker to which the source belongs to.
        /// </summary>
        private readonly string _ticker;

        /// <summary>
        /// Holds the FqlRequest which is used to retrieve the data.
        /// </summary>
        private FqlRequest _request;

        /// <summary>
        /// Creates a fql data source.
        /// </summary>
        /// <param name="fqlDef">The fql definition for the source.</param>
        /// <param name="ticker">The ticker to which this data source belongs to</param>
        public FqlDataSource(FqlDefinition fqlDef, string ticker)
        {
            // The ticker is fixed for the life of the source, and every request built later is
            // bound to it.
            Contract.Requires(fqlDef != null);
            Contract.Requires(ticker != null);

            _fqlDefinition = fqlDef;
            _ticker = ticker;
        }

        /// <summary>Requests an update for the data values.</summary>
        /// <param name="dsp">The data source parameter to be used.</param>
        /// <param name="group">The data request group the request should belong to.</param>
        public void RequestUpdate(DataSourceParameter dsp, DataRequestGroup group)
        {
            // A new request replaces the one kept from a previous call, so ProcessUpdate only
            // looks up the result of the latest request.
            Contract.Requires(dsp != null);
            Contract.Requires(group != null);

            // we need to parse all 
            string parsedFql = Utilities.ParseFqlParameters(ReplaceVariables(dsp.Variables, _fqlDefinition.FqlFormula), dsp, false);

            // Time formatted definitions need a request that carries the time zone; the time zone
            // may be null when the definition was built without a zone id.
            if (_fqlDefinition.IsTimeFormat)
            {
                _request = new FqlTimeRequest(_fqlDefinition.TimeZone, _ticker, parsedFql, _fqlDefinition.CacheTime);
            }
            else
            {
                _request = new FqlRequest(_ticker, parsedFql, _fqlDefinition.CacheTime);
            }

            // The request is only queued in the group here; results arrive later through
            // ProcessUpdate.
            group.AddRequest(_request);
        }

        /// <summary>
        /// Replaces the fql input variables with a parameter.
        /// </summary>
        /// <param name="vars">The variables to replace.</param>
        /// <param name="fql">The fql string to scan in.</param>
        /// <returns>Returns a fql string with all the variables replaced.</returns>
        private string ReplaceVariables(IDictionary<string, string> vars, string fql)
        {
            // Replacements run in dictionary order on the growing text, so a value that contains
            // another key is replaced again by a later pair. An empty map returns the formula
            // unchanged.
            var sb = new StringBuilder(fql);
            foreach (KeyValuePair<string, string> kv in vars)
            {
                sb.Replace(kv.Key, kv.Value);
            }

            return sb.ToString();
        }

        /// <summary>Processes the request and the value update event gets notified.</summary>
        /// <param name="group">The data request group containing the fql request belonging to this definition.</param>
        public void ProcessUpdate(DataRequestGroup group)
        {
            Contract.Requires(group != null);

            // Without an earlier RequestUpdate there is nothing to look up, so no event is raised.
            if (_request == null)
            {
                return;
            }

            IList<object> result;
            // When the group has no result for this request yet, nothing is raised, and a later
            // call may still deliver it.
            if (group.TryGetResult(_request, out result))
            {
                // Each raw value is wrapped one to one, so the event carries as many entries as
                // the result list, zero included.
                var results = new List<ResultData>(result.Count);
                foreach (object o in result)
                {
                    results.Add(ResultData.Create(o, false, false));
                }

                RaiseValueUpdated(this, new ValueUpdatedEventArg(results));
            }
        }

        /// <summary>This method does nothing, because it is not a real time request.</summary>
        public void CancelRealTimeSubscription()
        {
        }

        /// <summary>
        /// Gets fired as soon as the FQL request gets updated via the ProcessUpdate method.
        /// </summary>
        public event EventHandler<ValueUpdatedEventArg> ValueUpdated;

        /// <summary>
        /// Raises the ValueUpdated event.
        /// </summary>
        /// <param name="sender">The object firing the event.</param>
        /// <param name="args">The ValueUpdatedEventArg object containing the new data</param>
        private void RaiseValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            // The handler is copied first so that a subscriber removed between the null check and
            // the call cannot cause a null reference.
            EventHandler<ValueUpdatedEventArg> handler = ValueUpdated;
            if (handler != null)
            {
                handler(sender, args);
            }
        }

        /// <summary>Dispose of any resources used by this property source.</summary>
        public void Dispose()
        {
        }
    }
}
