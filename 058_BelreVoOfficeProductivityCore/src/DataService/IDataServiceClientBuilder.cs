/*
 * Builder that takes interceptors as delegates or objects, returns a builder for chaining, then
 * builds the client.
 */
namespace BelreVo.Office.Productivity.Core.DataService;

public interface IDataServiceClientBuilder
{
    IDataServiceClientBuilder AddInterceptor(InterceptorDelegate interceptor);
    IDataServiceClientBuilder AddInterceptor(IDataServiceInterceptor interceptor);
    IDataServiceClient Build();
}
