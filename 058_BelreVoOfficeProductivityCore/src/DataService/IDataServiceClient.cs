/*
 * Contract for executing one data service request described by a RequestContext and returning its
 * response.
 */
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Office.Productivity.Core.DataService;

public interface IDataServiceClient
{
    Task<BelreVo.Interop.DataService.IResponse> ExecuteRequestAsync(RequestContext requestContext, CancellationToken cancellationToken = default);
}
