/*
 * Wraps one request together with a dictionary of arbitrary items that interceptors handling it
 * can share. A null request is rejected at construction.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.DataService;

namespace BelreVo.Office.Productivity.Core.DataService
{
    public class RequestContext
    {
        public IRequest Request { get; }

        public Dictionary<object, object> Items { get; } = new Dictionary<object, object>();

        public RequestContext(IRequest request)
        {
            Request = request ?? throw new ArgumentNullException(nameof(request));
        }
    }
}
