/*
 * Creates a request to the sharepointonline service at a given resource location. It tags the
 * request with the user's FendemexVersion and a new GUID as request id, so each call gets a
 * distinct id, and wraps it in a RequestContext.
 */
using System;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using BelreVo.Office.Productivity.Core.DataService;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions
{
    internal static class ExecutorExtensions
    {
        private const string Name = "sharepointonline";

        public static RequestContext CreateDefaultSharePointOnlineRequestContext(this IExecutor executor, string resourceLocation)
        {
            var request = executor.CreateRequest(Name, resourceLocation);
            request.SetSharePointOnlineAtlasVersionHeader(UserInformation.FendemexVersion);
            request.SetSharePointOnlineRequestIdHeader(Guid.NewGuid().ToString());
            return new RequestContext(request);
        }
    }
}
