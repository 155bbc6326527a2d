#region

using System.Collections.Concurrent;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Sliders;
using log4net;

#endregion

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    /// Resolves user-typed identifiers through the widget identifier service.
    /// </summary>
    public interface IWidgetResolution
    {
        /// <summary>
        /// sanitizedInputs returns the cleaned inputs that were actually resolved. returnAllIds
        /// asks for every match, not only one.
        /// </summary>
        IEnumerable<string> PerformWidgetResolve(IEnumerable<string> inputIdents,
            bool returnAllIds, out IEnumerable<string> sanitizedInputs);

        /// <summary>
        /// Returns metadata keyed by the identifier that was passed in.
        /// </summary>
        IDictionary<string,IdResolutionApiMetadata> FetchIdMetadata(IEnumerable<string> identifiers);

        /// <summary>
        /// Change the ticker locale if necessary
        /// </summary>
        void UpdateLocalExchange(string localExchange);

        /// <summary>
        /// Resolution of local exchanges requires a non-empty string, for valid resolution with the BelreVo Widgets API.  We 
        /// perform this check here in the app model domain so that we don't need to make a host call each time we want to 
        /// perform a search operation.
        /// </summary>
        void SignalLocalExchangeCannotBeEmpty();
    }
}
