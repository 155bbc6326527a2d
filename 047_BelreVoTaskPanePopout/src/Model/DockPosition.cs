namespace BelreVo.TaskPane.Popout.Model
{
    /// <summary>
    /// Float means the panel is not docked, so FloatLocation and FloatSize are the values in use.
    /// </summary>
    public enum DockPosition
    {
        DockLeft,
        DockRight,
        Float
    }
}
