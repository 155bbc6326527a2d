/*
 * Exception type for when no active presentation is found; the parameterless constructor supplies
 * that default message.
 */
using System.Diagnostics.CodeAnalysis;
using System;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Coverage tools skip this class, which only passes its arguments to the Exception
    /// constructors.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class PowerPointNoActivePresentationException: Exception
    {
        public PowerPointNoActivePresentationException() : base("No active presentation found") { }
        public PowerPointNoActivePresentationException(string message) : base(message) { }
        public PowerPointNoActivePresentationException(string message, Exception inner) : base(message, inner) { }
    }
}
