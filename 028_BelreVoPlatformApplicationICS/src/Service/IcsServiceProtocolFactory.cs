using BelreVo.Platform.Application.ICS.Core.Services;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Protocol factory implementation for the ICS_Service executable.
    /// </summary>
    [Export("IServiceProtocolFactory+RunApp", typeof(IServiceProtocolFactory))]
    [PartCreationPolicy(CreationPolicy.Any)]
    public class IcsServiceProtocolFactory : IServiceProtocolFactory
    {
        /// <summary>
        /// Shared by every protocol created from this factory.
        /// </summary>
        private readonly ILoggingService _loggingService;

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsServiceProtocolFactory"/> class.
        /// </summary>
        /// <param name="loggingService">The logging service.</param>
        [ImportingConstructor]
        public IcsServiceProtocolFactory(ILoggingService loggingService)
        {
            // Checked because every protocol created here takes this logger.
            Contract.Requires(loggingService != null);

            _loggingService = loggingService;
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

            // Always the ICS_Service executable protocol, whatever the registry says.
            return new IcsServiceProtocol<TResponse>(_loggingService);
        }
    }
}
