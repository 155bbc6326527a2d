using System;
using System.IO;
using System.Threading.Tasks;
using EvtaTra.Utilities;
using Logger = EvtaTra.Utilities.Logger;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Interceptors;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services;
using BelreVo.Office.Productivity.Core.DataService;
using BelreVo.Office.Productivity.Core.DataService.Extensions;
using Microsoft.Identity.Client;
using Microsoft.Identity.Client.Extensions.Msal;
using Polly;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline
{
    /// <summary>
    /// A static class providing methods to create all major objects in the SharePoint Online client assembly.
    /// </summary>
    public static class SharePointOnlineFactories
    {
        /// <summary>
        /// Creates the SharePoint Online client.
        /// </summary>
        /// <returns>An <see cref="ISharePointOnlineClient"/> object.</returns>
        public static ISharePointOnlineClient CreateSharePointOnlineClient()
        {
            // The same executor is shared by the request builder and the data service client so
            // contexts it creates match the pipeline.
            IExecutor executor = new ExecutorClass();

            // Set up all the policies for the data service client.
            IDataServiceClient dataServiceClient
                = new DataServiceClientBuilder(executor)
                .AddInterceptor(new SharePointOnlineExceptionHandlerInterceptor())
                .AddInterceptor(new SharePointOnlineUnsuccessfulResponseInterceptor())
                .AddInterceptor(new SharePointOnlineAuthenticationInterceptor(TokenManager.Value))
                .AddInterceptor(new SharePointOnlineLoggingInterceptor())
                .AddPollyInterceptor(Policy.TimeoutAsync<IResponse>(TimeSpan.FromSeconds(10.0)))
                .Build();

            return new SharePointOnlineClient(executor, dataServiceClient);
        }

        /// <summary>
        /// Returns the single process-wide token manager, the same instance the client's
        /// authentication interceptor uses.
        /// </summary>
        public static IMicrosoftIdentityTokenManager CreateOrGetTokenManager() => TokenManager.Value;

        /// <summary>
        /// Builds the MSAL public client and attaches the file-backed token cache before anyone can
        /// acquire a token.
        /// </summary>
        private static IPublicClientApplication CreateApplication()
        {
            var application =
                PublicClientApplicationBuilder
                    .Create(SharePointOnlineConfig.ApplicationId)
                    .WithConfiguredInteractiveAuthRedirect()
                    .WithLogging(Log) // Instruct Microsoft Identity Client to log using our logger.
                    .Build();

            RegisterPersistentCache(application);

            return application;
        }

        /// <summary>
        /// The cache helper is created synchronously on a pool thread so this can run inside a Lazy
        /// factory without a caller sync context.
        /// </summary>
        private static void RegisterPersistentCache(IClientApplicationBase application)
        {
            var storageProperties =
                new StorageCreationPropertiesBuilder(SharePointOnlineMsalCacheFilename, SharePointOnlineMsalCacheBasePath)
                // Windows keeps the cache encrypted for the user (DPAPI) and ignores this; on Linux, where
                // there is no keyring, the cache is a file only the user can read.
                .WithLinuxUnprotectedFile()
                .Build();

            // The VSTHRD002 diagnostic is suppressed once, here, instead of everywhere, which makes the code below awaiting on a TPL Task synchronously.
#pragma warning disable VSTHRD002 // Avoid problematic synchronous waits
            MsalCacheHelper msalCacheHelper = Task.Run(() => MsalCacheHelper.CreateAsync(storageProperties)).Result;
#pragma warning restore VSTHRD002 // Avoid problematic synchronous waits

            // Make sure the user cache will persist in the file system.
            msalCacheHelper.RegisterCache(application.UserTokenCache);
        }

        /// <summary>
        /// Maps MSAL levels onto the shared logger; the PII flag is ignored.
        /// </summary>
        private static void Log(LogLevel level, string message, bool _)
        {
            switch (level)
            {
                case LogLevel.Always:
                    Logger.LogInfo(message);
                    return;

                case LogLevel.Error:
                    // MsalUiRequiredException is expected whenever silent sign-in needs the user,
                    // so it is logged as a warning, not an error.
                    if (!string.IsNullOrWhiteSpace(message) && message.IndexOf("MsalUiRequiredException", StringComparison.OrdinalIgnoreCase) != -1)
                    {
                        Logger.LogWarning(message);
                        return;
                    }
                    Logger.LogError(message);
                    return;

                case LogLevel.Warning:
                    Logger.LogWarning(message);
                    return;

                case LogLevel.Info:
                    Logger.LogInfo(message);
                    return;

                case LogLevel.Verbose:
                    Logger.LogDebug(message);
                    return;

                default:
                    Logger.LogInfo(message);
                    break;
            }
        }

        /// <summary>
        /// Cache file resolves under the user's local application data folder, so it is per user
        /// and shared by all processes of that user.
        /// </summary>
        private static readonly string SharePointOnlineMsalCacheBasePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
        private const string SharePointOnlineMsalCacheFilename = @"BelreVo\Cache\MsalCache\sharepoint_online_msal_cache.txt";

        /// <summary>
        /// Lazy makes the application and its cache created once, on first use, and thread-safely.
        /// </summary>
        private static readonly Lazy<IMicrosoftIdentityTokenManager> TokenManager = new Lazy<IMicrosoftIdentityTokenManager>(() => new SingleAccountMicrosoftIdentityTokenManager(CreateApplication()));
    }
}
