using BelreVo.Interop.DataService;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions
{
    internal static class RequestExtensions
    {
        /// <summary>
        /// A new GUID is passed per request, so this value does not repeat across calls.
        /// </summary>
        public static void SetSharePointOnlineRequestIdHeader(this IRequest request, string requestId)
        {
            request.SetHeader("x-request-id", requestId);
        }

        /// <summary>
        /// Set the user's version of atlas on the SharePoint Online request.
        /// </summary>
        public static void SetSharePointOnlineAtlasVersionHeader(this IRequest request, string fendemexVersion)
        {
            request.SetHeader("fendemexVersion", fendemexVersion);
        }
    }
}
