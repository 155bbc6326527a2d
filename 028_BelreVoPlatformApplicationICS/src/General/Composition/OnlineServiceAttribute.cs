/*
 * MEF metadata attribute that adds an IsOnline entry, always true, to the metadata of the marked
 * export.
 */
using System;
using System.ComponentModel.Composition;

namespace BelreVo.Platform.Application.ICS.General.Composition
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method | AttributeTargets.Property | AttributeTargets.Field, Inherited = true, AllowMultiple = false)]
    [MetadataAttribute]
    public sealed class OnlineServiceAttribute : Attribute
    {
        public bool IsOnline { get { return true; } }

        public OnlineServiceAttribute()
        {
        }
    }
}
