using System;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// Marks a property of a component as part of its state: a persistent one is saved with the
    /// component and read back when it loads; a mutable one also takes the values the host updates.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class ApplicationStateAttribute : Attribute
    {
        public bool IsMutable { get; set; }

        public bool IsPersistent { get; set; }
    }
}
