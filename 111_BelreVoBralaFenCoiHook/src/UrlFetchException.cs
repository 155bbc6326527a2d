/*
 * Thrown by WebAppLoader when the service broker returns no URL.
 */
using System;

namespace BelreVo.BralaFen.CoiHook
{
    public class UrlFetchException : Exception
    {
        public UrlFetchException(string message)
            : base(message)
        {
        }
    }
}
