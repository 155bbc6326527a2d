namespace BelreVo.TaskPane.Popout.Model
{
    /// <summary>
    /// Float means the panel is not docked, so FloatLocation and FloatSize are the values in use.
    /// </summary>
    public enum DockPosition
    {
        DockLeft,
        DockRight,
        Float,
        // The sidebar is not shown (the Pitchly pane widens it only when shown).
        Hidden,
        // The names the docking container and the pane manager use.
        Left = DockLeft,
        Right = DockRight,
        Floating = Float,
        Undocked = Float
    }
}
