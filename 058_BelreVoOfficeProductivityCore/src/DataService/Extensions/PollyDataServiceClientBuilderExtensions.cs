/*
 * Lets a Polly async policy be added to the builder as an interceptor that runs the rest of the
 * chain inside that policy.
 */
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.DataService.Interceptors;
using Polly;

namespace BelreVo.Office.Productivity.Core.DataService.Extensions
{
    public static class PollyDataServiceClientBuilderExtensions
    {
        public static IDataServiceClientBuilder AddPollyInterceptor(this IDataServiceClientBuilder builder, AsyncPolicy<IResponse> policy)
        {
            return builder.AddInterceptor(new PollyInterceptor(policy));
        }
    }
}
