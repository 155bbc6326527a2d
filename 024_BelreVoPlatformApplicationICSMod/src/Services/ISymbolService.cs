using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    /// Interface for symbol related services.
    /// </summary>
    public interface ISymbolService
    {
        /// <summary>
        /// Publish a symbol to other host applications.
        /// </summary>
        /// <param name="symbols">The symbols.</param>
        void BroadcastActiveSymbolsAsync(IEnumerable<string> symbols);

        /// <summary>
        /// Gets the topmost symbols.
        /// </summary>
        /// <value>The topmost symbols.</value>
        IEnumerable<string> ActiveSymbols
        {
            // Read-only; it changes through the broadcast and queueing methods.
            get;
        }

        /// <summary>
        /// Exports the current state of the chart's identifiers to be picked up by the next chart opened.
        /// Note that this information will be deleted when we attempt to open the next chart.
        /// </summary>
        void ExportPreviousChartIdentifierState(ICS_Chart previousChart);

        /// <summary>
        /// Gets the ics chart identifiers for import causing the chart to retrieve its identifiers when starting up.
        /// </summary>
        /// <remarks>
        /// This method will return null when another chart has already retrieved the traveling identifiers when 
        /// starting up.
        /// </remarks>
        IdentifiersState GetImportIdentfiers(ChartType newChartType);

        /// <summary>
        /// Sets the ics chart identifiers for import.
        /// </summary>
        /// <param name="type">The chart type.</param>
        void SetTravellingIdentifiers(ChartType type, IdentifiersState ids);

        /// <summary>
        /// The call for broadcast events will be queued until <see cref="StopQueueingActiveSymbolsChanged"/> gets called.  This represents an active symbols transaction.
        /// </summary>
        void StartQueueingActiveSymbolsChanged();

        /// <summary>
        /// Any active symbols transaction will be destroyed here and, if instructed, the queued active symbols change events will be propagated.
        /// </summary>
        void StopQueueingActiveSymbolsChanged(bool propagateQueuedTickers);
    }
}
