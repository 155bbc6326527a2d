/*
 * Thrown for missing, mistyped or unsupported COI event values; CoiHandler logs it.
 */
using System;

namespace BelreVo.BralaFen.CoiHook
{
    public class InvalidCoiEventException : Exception
    {
        public InvalidCoiEventException(string message)
            : base(message)
        {
        }
    }
}
