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
        [Alvatec("Heading1")]
        MainTitle,
        [Alvatec("Heading2")]
        Subtitle1,
        [Alvatec("Heading3")]
        Subtitle2,
        [Alvatec("Heading4")]
        Subtitle3,
        [Alvatec("ChartHeader")]
        Header,
        [Alvatec("ChartFooter")]
        Footer
    }

    public enum LabelPosition
    {
        /// <summary>
        /// Left maps to an empty engine suffix, so the plain heading name is used unchanged.
        /// </summary>
        [Alvatec("")]
        [Description("Left")]
        Left,
        [Alvatec("Center")]
        [Description("Center")]
        Center,
        /// <summary>
        /// Right maps to the engine suffix "Alt" even though it is described as "Right".
        /// </summary>
        [Alvatec("Alt")]
        [Description("Right")]
        Right
    }
}
