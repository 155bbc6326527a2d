/*
 * Defines the Fibonacci tool's label modes, the directions a drawn line can be extended, the Id
 * string for that extend option, and the two ways a series color is chosen; many members also
 * carry a DisplayDescription read from DrawingResources.
 */
using System.ComponentModel;
using System.Security.Cryptography;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    //On fibinacci tool
    public enum FibonacciLabels
    {
        [Description("None"), DisplayDescription("None", typeof(DrawingResources))]
        None,
        [Description("ShowValue"), DisplayDescription("Show Value", typeof(DrawingResources))]
        ShowValue,
        [Description("ShowPercent"), DisplayDescription("Show Percent", typeof(DrawingResources))]
        ShowPercent,
        /// <summary>
        /// The enum isn't marked Flags, so ShowBoth is its own member rather than a combination
        /// that code should build from the other two.
        /// </summary>
        [Description("ShowBoth"), DisplayDescription("Show Both", typeof(DrawingResources))]
        ShowBoth
    }

    public enum ExtendLineDirection
    {
        /// <summary>
        /// Unlike the other directions, None has only a Description and no DisplayDescription.
        /// </summary>
        [Description("None")]
        None,
        [Description("Left"), DisplayDescription("Left", typeof(DrawingResources))]
        Left,
        [Description("Right"), DisplayDescription("Right", typeof(DrawingResources))]
        Right,
        [Description("Both"), DisplayDescription("Both", typeof(DrawingResources))]
        Both
    }

    /// <summary>
    /// Defined the extent line direction enum.
    /// </summary>
    public static class ExtendLineDirectionConstants
    {
        /// <summary>
        /// Defines the id.
        /// </summary>
        public const string Id = "ExtendLineDirection";
    }

    /// <summary>
    /// Defines the series color modes
    /// </summary>
    public enum SeriesColorMode
    {
        /// <summary>
        /// First member, so it is the default value of an unset SeriesColorMode.
        /// </summary>
        [Description("StylesetSeriesNumber")]
        StylesetSeriesNumber,
        [Description("Explicit")]
        Explicit
    }
}
