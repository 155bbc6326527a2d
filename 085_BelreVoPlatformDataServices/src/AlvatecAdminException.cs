/*
 * Exception type that AlvatecAdminService and RawAlvatecAdminData throw when fetching or parsing
 * the payload fails.
 */
using System;

namespace BelreVo.Platform.DataServices
{
    public class AlvatecAdminException : Exception
    {
        public AlvatecAdminException(string message) : base(message) { }
        public AlvatecAdminException(string message, Exception innerException) : base(message, innerException) { }
    }
}
