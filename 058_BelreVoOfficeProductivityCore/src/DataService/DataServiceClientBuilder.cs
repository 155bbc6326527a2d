/*
 * Collects interceptors in the order they are added and, on Build, chains them into one delegate
 * that ends with an executor interceptor sending the request through the IExecutor. The first
 * interceptor added runs outermost, and each interceptor's next delegate calls the one added after
 * it.
 */
using System.Collections.Generic;
using System.Linq;
using DMUtilities;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.DataService.Extensions;
using BelreVo.Office.Productivity.Core.DataService.Interceptors;

namespace BelreVo.Office.Productivity.Core.DataService
{
    public class DataServiceClientBuilder : IDataServiceClientBuilder
    {
        private readonly IExecutor _executor;
        private readonly List<InterceptorDelegate> _interceptorCollection = new List<InterceptorDelegate>();

        public DataServiceClientBuilder(IExecutor executor)
        {
            _executor = executor;
        }
        
        public IDataServiceClientBuilder AddInterceptor(InterceptorDelegate interceptor)
        {
            _interceptorCollection.Add(interceptor);
            return this;
        }

        public IDataServiceClientBuilder AddInterceptor(IDataServiceInterceptor interceptor)
        {
            // Interface instances are stored as their InvokeAsync method, so both overloads feed
            // the same list.
            return AddInterceptor(interceptor.InvokeAsync);
        }

        public IDataServiceClient Build()
        {
            DataServiceExecutorInterceptor dataServiceExecutor = new DataServiceExecutorInterceptor(
                _executor
            );

            
            // Aggregate without a seed throws on an empty sequence, so the executor is used alone
            // when no interceptors were added.
            if (!_interceptorCollection.Any())
            {
                return new DataServiceClient(dataServiceExecutor.InvokeAsync);
            }

            // Example: with A then B added, the result is A.Concat(B).Concat(executor), so A runs
            // first, A's next reaches B, and B's next reaches the executor.
            var aggregatedInterceptor = _interceptorCollection.Aggregate((interceptorAggregate, interceptor) => 
                interceptorAggregate.Concat(interceptor)
            ).Concat(dataServiceExecutor.InvokeAsync);
            
            return new DataServiceClient(aggregatedInterceptor);
        }
    }
}
