/*
 * Composes two interceptors: the first one's next delegate runs the second, and the second
 * receives the outer next as its own.
 */
namespace BelreVo.Office.Productivity.Core.DataService.Extensions
{
    public static class InterceptorDelegateExtensions
    {
        public static InterceptorDelegate Concat(this InterceptorDelegate firstInterceptor, InterceptorDelegate nextInterceptor)
        {
            return (context, next, token) =>
                firstInterceptor(context, (nextContext, nextToken) => nextInterceptor(nextContext, next, nextToken), token);
        }
    }
}
