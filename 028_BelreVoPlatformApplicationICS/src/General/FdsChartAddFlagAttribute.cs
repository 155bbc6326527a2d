using System;
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Describes a call to a chart object that adds something.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
    public sealed class FdsChartAddFlagAttribute : Attribute
    {
        /// <summary>
        /// The required flag to perform an add method.
        /// </summary>
        public AddFlags Flag { get; private set; }

        /// <summary>
        /// Constructs a use for denoting FDS chart add flag attribute.
        /// </summary>
        /// <param name="attr"></param>
        public FdsChartAddFlagAttribute(AddFlags attr)
        {
            // Flag is set only here; its setter is private, so the value is fixed once the
            // attribute is constructed.
            this.Flag = attr;
        }
    }
}
