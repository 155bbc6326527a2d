/*
 * Contract for searching logos by query at a given image size and fetching one result's image
 * bytes, both cancellable.
 */
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Office.Productivity.Core.Clients.Logos;

public interface ILogoServiceConnector
{
    Task<IList<ILogoResult>> SearchForLogos(
        string query,
        int imageSize,
        CancellationToken token);

    Task<byte[]> GetLogoImage(ILogoResult result, int size, CancellationToken token);
}
