/*
 * Timeout exception that PollyInterceptor throws in place of Polly's TimeoutRejectedException,
 * keeping the original as the inner exception.
 */
using System;

namespace BelreVo.Office.Productivity.Core.DataService.Exceptions
{
    public class RequestTimeoutException : TimeoutException
    {
        public RequestTimeoutException() 
        {
        }

        public RequestTimeoutException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
