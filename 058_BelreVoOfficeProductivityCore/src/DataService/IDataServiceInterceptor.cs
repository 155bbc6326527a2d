/*
 * Pipeline step that gets the request context and the next delegate and returns a response,
 * possibly by calling next.
 */
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Office.Productivity.Core.DataService;

public interface IDataServiceInterceptor
{
    Task<BelreVo.Interop.DataService.IResponse> InvokeAsync(RequestContext context, RequestDelegate next, CancellationToken cancellationToken);
}
