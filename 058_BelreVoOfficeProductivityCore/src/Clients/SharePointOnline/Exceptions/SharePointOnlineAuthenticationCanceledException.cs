/*
 * Exception raised when SharePoint Online sign-in cannot complete, either because the interactive
 * window was canceled or because a silent request would need interactive sign-in.
 */
namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions
{
    using System;

    public class SharePointOnlineAuthenticationCanceledException : Exception
    {
        public SharePointOnlineAuthenticationCanceledException() : base()
        {
        }

        public SharePointOnlineAuthenticationCanceledException(string message) : base(message)
        {
        }

        public SharePointOnlineAuthenticationCanceledException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
