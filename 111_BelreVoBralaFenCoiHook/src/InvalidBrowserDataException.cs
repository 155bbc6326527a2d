/*
 * Exception carrying only a message, for browser data judged invalid.
 */
using System;

namespace BelreVo.BralaFen.CoiHook
{
    public class InvalidBrowserDataException : Exception
    {
        public InvalidBrowserDataException(string message)
            : base(message)
        {
        }
    }
}
