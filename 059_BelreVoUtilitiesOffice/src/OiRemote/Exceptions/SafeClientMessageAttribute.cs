using System;

namespace BelreVo.Utilities.Office.OiRemote.Exceptions
{
    /// <summary>
    /// Marks an exception whose message may be returned to the client as it is.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = false)]
    public sealed class SafeClientMessageAttribute : Attribute
    {
    }
}
