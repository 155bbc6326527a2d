using System;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    /// <summary>
    /// Exception indicating that a circular approval flow has been detected
    /// </summary>
    public class CircularReferenceException : Exception
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="message">The message describing this exception</param>
        public CircularReferenceException(string message)
            : base(message)
        {
        }
    }
}
