/*
 * Stores a fixed flag on XAxisType fields through the IsSingleton attribute, and the extension
 * method reads that flag back from an enum value.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General.Axis
{
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
    public sealed class IsSingleton : Attribute
    {
        public IsSingleton(bool isSingleton)
        {
            Value = isSingleton;
        }

        public bool Value { get; }
    }

    public static class Extensions
    {
        /// <summary>
        /// Looks up the IsSingleton attribute on this value's field and returns its stored flag.
        /// </summary>
        public static bool IsSingleton(this XAxisType thisParam)
        {
            return thisParam.GetAttribute<IsSingleton>().Value;
        }
    }
}
