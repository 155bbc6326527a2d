namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    using BelreVo.Platform.Application.ICS.Core.Collections;
    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
    using BelreVo.Platform.Application.ICS.Model.Property.Definition;

    /// <summary>
    /// This class represents a <see cref="PlainTextDataSource"/> data source.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class PlainTextDataSource : ICanUpdateSource, IDisposable
    {
        /// <summary>
        /// Holds the definition of the plain text input.
        /// </summary>
        private readonly PlainTextDefinition _textDefinition;

        /// <summary>
        /// Initializes a new instance of the <see cref="PlainTextDataSource"/> class.
        /// </summary>
        /// <param name="textDef">
        /// The <see cref="PlainTextDefinition"/> of the input.
        /// </param>
        public PlainTextDataSource(PlainTextDefinition textDef)
        {
            // The text is parsed on every request, so a definition may be shared between sources.
            Contract.Requires(textDef != null);

            _textDefinition = textDef;
        }

        /// <summary>Requests an update for the data values.</summary>
        /// <param name="dsp">The data source parameter to be used.</param>
        /// <param name="group">The data request group the request should belong to.</param>
        public void RequestUpdate(DataSourceParameter dsp, DataRequestGroup group)
        {
            Contract.Requires(dsp != null);
            Contract.Requires(group != null);

            // Unlike the FQL source, parameters are parsed with the last flag set to true, and no
            // variable replacement is done.
            var value = Utilities.ParseFqlParameters(_textDefinition.PlainText, dsp, true);

            // The value is raised at once during RequestUpdate, without any result from the group,
            // so subscribers must be attached before the request.
            RaiseValueUpdated(this, new ValueUpdatedEventArg(SingletonEnumerable.Create(ResultData.Create(value, false, false))));
        }

        /// <summary>Processes the request and the value update event gets notified.</summary>
        /// <param name="group">The data request group containing the fql request belonging to this definition.</param>
        public void ProcessUpdate(DataRequestGroup group)
        {
            // Nothing is done here, because the value was already delivered by RequestUpdate.
            Contract.Requires(group != null);
        }

        /// <summary>This method does nothing, because it is not a real time request.</summary>
        public void CancelRealTimeSubscription()
        {
        }

        /// <summary>
        /// Gets fired as soon as the plain text value gets updated via the RequestUpdate method.
        /// </summary>
        public event EventHandler<ValueUpdatedEventArg> ValueUpdated;

        /// <summary>
        /// Raises the ValueUpdated event.
        /// </summary>
        /// <param name="sender">The object firing the event.</param>
        /// <param name="args">The ValueUpdatedEventArg object containing the new data</param>
        private void RaiseValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            // The handler is copied first so that a concurrent unsubscribe cannot null it between
            // the check and the call.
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
