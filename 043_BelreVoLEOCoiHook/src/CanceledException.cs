/*
 * An Exception subclass that adds only a constructor taking a message.
 */
using System;

namespace BelreVo.LEO.CoiHook
{
    public class CanceledException : Exception
    {
        public CanceledException(string message) : base(message)
        {

        }
    }
}
