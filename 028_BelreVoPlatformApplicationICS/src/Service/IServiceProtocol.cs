namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// ICS Service Protocol interface.
    /// </summary>
    /// <typeparam name="T">The service response type.</typeparam>
    public interface IServiceProtocol<T> where T : IcsServiceResponse, new()
    {
        /// <summary>
        /// Execute the service request.
        /// </summary>
        /// <param name="request">The service request.</param>
        /// <returns>An instance of type <typeparamref name="T"/>.</returns>
        T Execute(IcsServiceRequest request);
    }
}
