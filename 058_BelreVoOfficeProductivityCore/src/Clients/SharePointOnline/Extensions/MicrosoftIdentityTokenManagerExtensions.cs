/*
 * Tests whether a token can be obtained without user interaction by trying a silent acquisition.
 * MsalUiRequiredException yields false, success yields true, and any other exception propagates to
 * the caller.
 */
using System.Threading.Tasks;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services;
using Microsoft.Identity.Client;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions
{
    public static class MicrosoftIdentityTokenManagerExtensions
    {
        public static async Task<bool> CanAcquireTokenSilentlyAsync(this IMicrosoftIdentityTokenManager tokenManager)
        {
            try
            {
                await tokenManager.AcquireTokenSilentlyAsync();
            }
            catch (MsalUiRequiredException)
            {
                return false;
            }

            return true;
        }
    }
}
