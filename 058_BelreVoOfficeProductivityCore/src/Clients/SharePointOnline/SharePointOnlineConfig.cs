namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline
{
    /// <summary>
    /// Constants shared by the client, interceptors and token manager; changing a header name
    /// changes what the gateway receives.
    /// </summary>
    internal static class SharePointOnlineConfig
    {
        public const string SharePointOnlineServiceName = "sharepointonline";
        public const string ApplicationId = "00000000-0000-0000-0000-000000000000";
        // This is the Azure AD Application ID, which is preregistered to get access to the SPO scheme.
        public const string RequestIdHeaderName = "x-request-id";
        public const string SharePointOnlineTokenHeaderName = "x-SPOnline-Access-Token";
        public const string AtlasVersionHeaderName = "fendemexVersion";

        /// <summary>
        /// Key in RequestContext.Items; the authentication interceptor treats only a boxed true
        /// under it as silent.
        /// </summary>
        public const string SilentAuthenticationRequestItemKey = "SilentAuthenticationRequest";

        public static readonly string[] Scopes =
        {
            "api://00000000-0000-0000-0000-000000000000/access_as_user", // The authorized scope to access /v1.0 of the SharePoint Online scheme.
        };
    }
}
