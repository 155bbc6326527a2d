/*
 * Delegate forms of the request pipeline: an interceptor takes the context plus the next step.
 */
using System.Threading.Tasks;
using System.Threading;

namespace BelreVo.Office.Productivity.Core.DataService;

public delegate Task<BelreVo.Interop.DataService.IResponse> InterceptorDelegate(RequestContext requestContext, RequestDelegate next, CancellationToken cancellationToken);

/// <summary>
/// Final or next handler: takes only the context and token and produces the response.
/// </summary>
public delegate Task<BelreVo.Interop.DataService.IResponse> RequestDelegate(RequestContext requestContext, CancellationToken cancellationToken);
