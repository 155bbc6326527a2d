namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// ICS Service Protocol factory interface.
    /// </summary>
    public interface IServiceProtocolFactory
    {
        /// <summary>
        /// Create an instance of type <see cref="IServiceProtocol{TResponse}" />.
        /// </summary>
        /// <typeparam name="TResponse">The service response type.</typeparam>
        /// <returns>An instance of <see cref="IServiceProtocol{TResponse}" />.</returns>
        IServiceProtocol<TResponse> CreateProtocol<TResponse>() where TResponse : IcsServiceResponse, new();
    }
}
