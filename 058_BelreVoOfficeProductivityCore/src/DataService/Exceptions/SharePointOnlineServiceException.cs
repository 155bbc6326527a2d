/*
 * Exception for SharePoint Online service failures that can carry an optional HTTP status code and
 * structured error details. StatusCode and Details stay null unless one of the two longest
 * constructors supplies them.
 */
using BelreVo.Office.Productivity.Core.DataService.Models;
using System;
using System.Net;

namespace BelreVo.Office.Productivity.Core.DataService.Exceptions
{
    public class SharePointOnlineServiceException : Exception
    {
        public HttpStatusCode? StatusCode { get; }
        public ErrorDetails Details { get; }

        public SharePointOnlineServiceException() : base()
        {
        }

        public SharePointOnlineServiceException(string message) : base(message)
        {
        }

        public SharePointOnlineServiceException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public SharePointOnlineServiceException(string message, Exception innerException, HttpStatusCode? statusCode)
            : base(message, innerException)
        {
            StatusCode = statusCode;
        }

        /// <summary>
        /// Chains to the three-argument constructor so the message, inner exception and status code
        /// are set before Details is assigned.
        /// </summary>
        public SharePointOnlineServiceException(string message, Exception innerException, HttpStatusCode? statusCode,
            ErrorDetails details)
            : this(message, innerException, statusCode)
        {
            Details = details;
        }
    }
}
