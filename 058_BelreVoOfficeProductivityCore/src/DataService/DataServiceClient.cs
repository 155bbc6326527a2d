/*
 * Sends each request by invoking a single composed interceptor delegate, with no outer next
 * delegate.
 */
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;

namespace BelreVo.Office.Productivity.Core.DataService
{
    public class DataServiceClient : IDataServiceClient
    {
        private readonly InterceptorDelegate _interceptor;
    
        public DataServiceClient(InterceptorDelegate interceptor)
        {
            _interceptor = interceptor;
        }

        public async Task<IResponse> ExecuteRequestAsync(RequestContext requestContext,
            CancellationToken cancellationToken = default(CancellationToken))
        {
            // Passing null as next means the last delegate in the chain must produce the response
            // itself; chains built by DataServiceClientBuilder end with the executor interceptor,
            // which never calls next.
            return await _interceptor.Invoke(requestContext, null, cancellationToken);
        }
    }
}
