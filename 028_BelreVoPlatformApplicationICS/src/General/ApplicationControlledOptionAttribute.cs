using System;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Denotes a constucted control option's values by the application.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
    public class ApplicationControlledOptionAttribute : Attribute
    {

        /// <summary>
        /// This is a marker attribute with no data; only its presence on a field matters.
        /// </summary>
        public ApplicationControlledOptionAttribute()
        {
        }
    }
}
