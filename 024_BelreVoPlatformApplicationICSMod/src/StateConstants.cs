namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Keys of the application state that the model reads; the same keys
    /// <see cref="ControllerStateWrapper"/> writes.
    /// </summary>
    public static class StateConstants
    {
        public const string SnapDrawingToolsToSeries = "ICS$SNAP_DRAWING_TOOLS_TO_SERIES";
    }
}
