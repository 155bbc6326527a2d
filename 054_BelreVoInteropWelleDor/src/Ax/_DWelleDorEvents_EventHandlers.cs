namespace BelreVo.Interop.WelleDor.Ax
{
    /// <summary>
    /// Handlers of the wrapper's events: the wrapper as sender, and the event's arguments, which
    /// carry back what the handler sets.
    /// </summary>
    public delegate void _DWelleDorEvents_ChartEventEventHandler(object sender, _DWelleDorEvents_ChartEventEvent e);
    public delegate void _DWelleDorEvents_KeyDownEventHandler(object sender, _DWelleDorEvents_KeyDownEvent e);
    public delegate void _DWelleDorEvents_KeyPressEventHandler(object sender, _DWelleDorEvents_KeyPressEvent e);
    public delegate void _DWelleDorEvents_KeyUpEventHandler(object sender, _DWelleDorEvents_KeyUpEvent e);
    public delegate void _DWelleDorEvents_MouseDownEventHandler(object sender, _DWelleDorEvents_MouseDownEvent e);
    public delegate void _DWelleDorEvents_MouseUpEventHandler(object sender, _DWelleDorEvents_MouseUpEvent e);
}
