using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Each Alvatec name is the label key used by the chart engine. Changing one breaks the
    /// mapping to the engine.
    /// </summary>
    public enum LabelLocation
    {
        [Fds("Heading1")]
        MainTitle,
        [Fds("Heading2")]
        Subtitle1,
        [Fds("Heading3")]
        Subtitle2,
        [Fds("Heading4")]
        Subtitle3,
        [Fds("ChartHeader")]
        Header,
        [Fds("ChartFooter")]
        Footer
    }

    public enum LabelPosition
    {
        /// <summary>
        /// Left maps to an empty engine suffix, so the plain heading name is used unchanged.
        /// </summary>
        [Fds("")]
        [Description("Left")]
        Left,
        [Fds("Center")]
        [Description("Center")]
        Center,
        /// <summary>
        /// Right maps to the engine suffix "Alt" even though it is described as "Right".
        /// </summary>
        [Fds("Alt")]
        [Description("Right")]
        Right
    }
}
