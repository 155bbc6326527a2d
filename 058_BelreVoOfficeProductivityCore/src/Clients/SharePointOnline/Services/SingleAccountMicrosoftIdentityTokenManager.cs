/*
 * Acquires SharePoint Online access tokens through an MSAL public client application. It tries the
 * token cache silently first. If MSAL requires user interaction and the caller allows it, it falls
 * back to interactive sign-in. After each interactive sign-in, every other cached account is
 * removed, so the cache keeps only the account that signed in last. Silent acquisition always uses
 * the first cached account.
 */
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions;
using Microsoft.Identity.Client;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services
{
    // Tokens and accounts are shared across processes because they're stored in user cache files.
    public class SingleAccountMicrosoftIdentityTokenManager : IMicrosoftIdentityTokenManager
    {
        public SingleAccountMicrosoftIdentityTokenManager(IPublicClientApplication application)
        {
            // The |= adds TLS 1.2 to the process-wide ServicePointManager setting without removing
            // protocols already enabled, so it affects every connection in the process.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12; // Modernize TLS for the application authentication library.
            _application = application;
        }

        public async Task<string> AcquireAccessTokenAsync(string[] scopes = null, CancellationToken cancellationToken = default, bool allowInteractiveFallback = true)
        {
            AuthenticationResult authResult;

            try
            {
                authResult = await AcquireTokenSilentlyAsync(scopes, cancellationToken);
            }
            catch (MsalUiRequiredException) when (allowInteractiveFallback)
            {
                // When fallback is disallowed, the filter fails and MsalUiRequiredException
                // reaches the caller. The authentication interceptor relies on this for silent
                // requests.
                authResult = await AcquireTokenInteractiveAsync(scopes, cancellationToken);
            }

            return authResult.AccessToken;
        }

        public async Task<AuthenticationResult> AcquireTokenInteractiveAsync
            (string[] scopes = null, CancellationToken cancellationToken = default)
        {
            AuthenticationResult authResult =
                await _application
                    .AcquireTokenInteractive(scopes ?? SharePointOnlineConfig.Scopes)
                    .WithConfiguredInteractiveAuth()
                    .ExecuteAsync(cancellationToken);

            // Runs only after a successful sign-in. If ExecuteAsync throws, for example because
            // the window was closed, the cached accounts are left untouched.
            await RemoveAccountsExcludingAsync(authResult.Account);

            return authResult;
        }

        // Attempt to acquire the token silently using the first account in the application's user token cache (the client application might have multiple accounts in its user token cache).
        public async Task<AuthenticationResult> AcquireTokenSilentlyAsync
            (string[] scopes = null, CancellationToken cancellationToken = default)
        {
            var userAccounts = await _application.GetAccountsAsync();

            // With an empty cache, FirstOrDefault passes a null account. MSAL answers that with
            // MsalUiRequiredException, which triggers the interactive fallback when it is allowed.
            return await _application
                .AcquireTokenSilent(scopes ?? SharePointOnlineConfig.Scopes, userAccounts.FirstOrDefault())
                .ExecuteAsync(cancellationToken);
        }

        public async Task RemoveAccountsAsync()
        {
            var accounts = await _application.GetAccountsAsync();

            await RemoveAccountsAsync(accounts);
        }

        private async Task RemoveAccountsExcludingAsync(IAccount excludedAccount)
        {
            var userAccounts = await _application.GetAccountsAsync();

            // Accounts are compared by HomeAccountId using object.Equals, so all cached accounts
            // except the one just signed in are removed.
            var accountsToRemove = userAccounts.Where(account => !Equals(account.HomeAccountId, excludedAccount.HomeAccountId));

            await RemoveAccountsAsync(accountsToRemove);
        }

        private async Task RemoveAccountsAsync(System.Collections.Generic.IEnumerable<IAccount> accounts)
        {
            foreach (var account in accounts)
            {
                await _application.RemoveAsync(account);
            }
        }

        private readonly IPublicClientApplication _application;
    }
}
