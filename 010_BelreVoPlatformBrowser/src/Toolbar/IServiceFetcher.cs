/*
 * Contract for an asynchronous byte source that can report its source name.
 */
using System.Threading.Tasks;

namespace BelreVo.Platform.Browser.Toolbar
{
   public interface IServiceFetcher
   {
      Task<byte[]> Fetch();
      string GetSourceName();
   }
}
