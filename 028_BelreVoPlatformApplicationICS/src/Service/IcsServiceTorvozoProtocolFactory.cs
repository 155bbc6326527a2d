using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core.Registry;
using BelreVo.Platform.Application.ICS.Core.Services;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Protocol factory implementation for the TORVOZO third pipe service.
    /// </summary>
    [Export("IServiceProtocolFactory+Torvozo", typeof(IServiceProtocolFactory))]
    [PartCreationPolicy(CreationPolicy.Any)]
    public class IcsServiceTorvozoProtocolFactory : IServiceProtocolFactory
    {
        /// <summary>
        /// Passed on to each protocol that is created; it is not checked for null.
        /// </summary>
        private readonly ILoggingService LoggingService;

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsServiceTorvozoProtocolFactory"/> class.
        /// </summary>
        /// <param name="loggingService">The logging service.</param>
        [ImportingConstructor]
        public IcsServiceTorvozoProtocolFactory(ILoggingService loggingService)
        {
            LoggingService = loggingService;
        }

        /// <summary>
        /// Creates a ICS_Service protocol instance for the specified response type.
        /// </summary>
        /// <typeparam name="TResponse">The ICS service response type.</typeparam>
        /// <returns>The new instance of the ICS service protocol.</returns>
        public IServiceProtocol<TResponse> CreateProtocol<TResponse>()
            where TResponse : IcsServiceResponse, new()
        {
            Contract.Ensures(Contract.Result<IServiceProtocol<TResponse>>() != null);

            // When the registry disallows TORVOZO connections this returns the ICS_Service executable
            // protocol instead.
            if (!RegistryAccessor.Instance.IsTorvozoConnectionAllowed)
            {
                return new IcsServiceProtocol<TResponse>(LoggingService);
            }

            // Either branch returns a new instance, which meets the non-null Ensures contract.
            return new IcsServiceTorvozoProtocol<TResponse>(LoggingService);
        }
    }
}
