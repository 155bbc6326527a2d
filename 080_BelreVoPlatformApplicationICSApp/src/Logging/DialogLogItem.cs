/*
 * Log entry holding a message fixed at construction, plus a publicly settable Milliseconds value
 * as part of ITime.
 */
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.Application.Logging
{
    class DialogLogItem : ITime
    {
        internal DialogLogItem(string message)
        {
            this.Message = message;
        }

        public long Milliseconds { get; set; }

        public string Message { get; private set; }
    }
}
