/*
 * Names the two toolbars, top (0) and bottom (1).
 */
namespace BelreVo.Platform.Application.ICS.General
{
    public enum ToolbarId
    {
        TOP_TOOLBAR,
        BOTTOM_TOOLBAR
    }
}
