/*
 * Numbers the quick-label settings of a series from 0 (Enabled) to 11 (VerticalPosition) by
 * implicit increments, so reordering members changes their values.
 */
namespace BelreVo.Platform.Application.ICS.General
{
    // Based on enum @QQTYPE comments on ChartServer/src/chart/src/seriesformatter.h
	public enum SeriesQuickLabelAttribute
    {
        Enabled = 0,
        Position,
        RightPositionModifier,
        LeftPositionModifier,
        UsesTextBox,
        TextBoxDisplayStyle,
        TextBoxFGStyle,
        FollowsSeriesColor,
        TextBoxBGColorFollowsSeries,
        Text,
        MaximumColorContrast,
        VerticalPosition
    }
}
