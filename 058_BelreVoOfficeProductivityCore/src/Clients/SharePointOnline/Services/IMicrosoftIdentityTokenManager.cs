/*
 * Contract for getting Microsoft identity tokens silently, interactively, or as a plain
 * access-token string that may fall back to interactive sign-in. It can also remove cached
 * accounts.
 */
using Microsoft.Identity.Client;

using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services;

public interface IMicrosoftIdentityTokenManager
{
    Task<string?> AcquireAccessTokenAsync(string[]? scopes = null, CancellationToken cancellationToken = default, bool allowInteractiveFallback = true);
    Task<AuthenticationResult?> AcquireTokenInteractiveAsync(string[]? scopes = null, CancellationToken cancellationToken = default);
    Task<AuthenticationResult?> AcquireTokenSilentlyAsync(string[]? scopes = null, CancellationToken cancellationToken = default);
    Task RemoveAccountsAsync();
}
