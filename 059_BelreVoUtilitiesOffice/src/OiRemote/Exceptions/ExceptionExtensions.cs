using System;

namespace BelreVo.Utilities.Office.OiRemote.Exceptions
{
    public static class ExceptionExtensions
    {
        /// <summary>
        /// The exception's message when its type carries <see cref="SafeClientMessageAttribute"/>,
        /// otherwise the fallback, so that no other detail reaches the client.
        /// </summary>
        public static string SafeMessage(this Exception exception, string fallback)
        {
            return exception != null && Attribute.IsDefined(exception.GetType(), typeof(SafeClientMessageAttribute))
                ? exception.Message
                : fallback;
        }
    }
}
