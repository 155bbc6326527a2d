/*
 * Builds requests for the SharePoint Online service, sends them through the data service client,
 * and deserializes each JSON body into a model with Json.NET. Each method creates a default
 * request context for a /v1.0 path, sets GET and any query parameters, and awaits the pipeline.
 * Sharing URLs are first encoded as unpadded URL-safe base64 prefixed with u!. The silent flag on
 * the latest-version lookup reaches the authentication interceptor through the context items.
 */
using System;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models;
using BelreVo.Office.Productivity.Core.DataService;
using BelreVo.Office.Productivity.Core.DataService.Extensions;
using Newtonsoft.Json;
using Polly;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline
{
    /// <summary>
    /// A client for making requests to SharePoint Online.
    /// </summary>
    internal class SharePointOnlineClient : ISharePointOnlineClient
    {
        private readonly IExecutor _executor;
        private readonly IDataServiceClient _dataServiceClient;

        public SharePointOnlineClient(IExecutor executor, IDataServiceClient dataServiceClient)
        {
            _executor = executor;
            _dataServiceClient = dataServiceClient;
        }

        public async Task<FileInfo> GetFileInfoAsync(string driveId, string itemId, CancellationToken token = default)
        {
            RequestContext requestContext = _executor.CreateDefaultSharePointOnlineRequestContext("/v1.0/FileInfo");
            requestContext.Request.HttpMethod = HttpMethod_t.HttpMethod_Get;
            requestContext.Request.SetQueryParameter("driveId", driveId);
            requestContext.Request.SetQueryParameter("itemId", itemId);

            // With the client built by SharePointOnlineFactories, a non-success status or a
            // canceled sign-in surfaces as an exception from this call, not as a body to
            // deserialize.
            IResponse response = await _dataServiceClient.ExecuteRequestAsync(requestContext, token);

            return JsonConvert.DeserializeObject<FileInfo>(response.DataAsString);
        }

        public async Task<LatestVersionFile> GetLatestVersionFileAsync(string sharingUrl, bool silent = false, CancellationToken token = default)
        {
            string encodedSharingUrl = EncodeToUnpaddedBase64(sharingUrl);

            RequestContext requestContext = _executor.CreateDefaultSharePointOnlineRequestContext("/v1.0/LatestVersionFile");
            requestContext.Request.HttpMethod = HttpMethod_t.HttpMethod_Get;
            requestContext.Request.SetQueryParameter("encodedSharingUrl", encodedSharingUrl);

            if (silent)
            {
                // The key is set only when silent, so a default call still allows interactive
                // sign-in. With the key set, the authentication interceptor converts a needed
                // sign-in into SharePointOnlineAuthenticationCanceledException.
                requestContext.Items[SharePointOnlineConfig.SilentAuthenticationRequestItemKey] = true;
            }

            IResponse response = await _dataServiceClient.ExecuteRequestAsync(requestContext, token);

            return JsonConvert.DeserializeObject<LatestVersionFile>(response.DataAsString);
        }

        public async Task<TemplateDirDelta> GetTemplateDirDeltaAsync(string sharingUrl, string deltaToken = "", string extensionFilter = "", CancellationToken token = default)
        {
            string encodedSharingUrl = EncodeToUnpaddedBase64(sharingUrl);

            // The encoded URL goes into the path. Its characters are letters, digits, '-' and '_'
            // after the u! prefix, with no '/', '+' or '=', so it fits in one path segment.
            RequestContext requestContext = _executor.CreateDefaultSharePointOnlineRequestContext($"/v1.0/templateDirDeltas/encodedSharingUrl/{encodedSharingUrl}");
            requestContext.Request.HttpMethod = HttpMethod_t.HttpMethod_Get;
            // A null or empty delta token or extension filter is left out of the query entirely
            // rather than sent as an empty value.
            if (!string.IsNullOrEmpty(deltaToken))
            {
                requestContext.Request.SetQueryParameter("deltaToken", deltaToken);
            }

            if (!string.IsNullOrEmpty(extensionFilter))
            {
                requestContext.Request.SetQueryParameter("extensionFilter", extensionFilter);
            }

            IResponse response = await _dataServiceClient.ExecuteRequestAsync(requestContext, token);

            return JsonConvert.DeserializeObject<TemplateDirDelta>(response.DataAsString);
        }

        public async Task<TemplateDirDelta> GetTemplateDirDeltaAsync(string driveId, string folderId, string deltaToken = "", string extensionFilter = "", CancellationToken token = default)
        {
            // driveId and folderId are placed into the path as given, without any encoding.
            RequestContext requestContext = _executor.CreateDefaultSharePointOnlineRequestContext($"/v1.0/templateDirDeltas/driveId/{driveId}/id/{folderId}");
            requestContext.Request.HttpMethod = HttpMethod_t.HttpMethod_Get;
            if (!string.IsNullOrEmpty(deltaToken))
            {
                requestContext.Request.SetQueryParameter("deltaToken", deltaToken);
            }

            if (!string.IsNullOrEmpty(extensionFilter))
            {
                requestContext.Request.SetQueryParameter("extensionFilter", extensionFilter);
            }

            IResponse response = await _dataServiceClient.ExecuteRequestAsync(requestContext, token);

            return JsonConvert.DeserializeObject<TemplateDirDelta>(response.DataAsString);
        }

        internal static string EncodeToUnpaddedBase64(string shareUrl)
        {
            // The URL is encoded from its UTF-8 bytes, so non-ASCII characters survive. For
            // example, "ab" encodes to "YWI=", which is returned as "u!YWI".
            string base64String = Convert.ToBase64String(Encoding.UTF8.GetBytes(shareUrl));

            // By convention, strip any trailing '=' padding, convert '/' to '_', and convert '+' to '-'.
            return $"u!{base64String.TrimEnd('=').Replace('/', '_').Replace('+', '-')}";
        }
    }
}
