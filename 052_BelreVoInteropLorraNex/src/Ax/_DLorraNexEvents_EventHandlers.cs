namespace BelreVo.Interop.LorraNex.Ax
{
    /// <summary>
    /// Handlers of the wrapper's events: the wrapper as sender, and the event's arguments, which
    /// carry back what the handler sets.
    /// </summary>
    public delegate void _DLorraNexEvents_IdentifierChangedEventHandler(object sender, _DLorraNexEvents_IdentifierChangedEvent e);
    public delegate void _DLorraNexEvents_ValidateIdentEventHandler(object sender, _DLorraNexEvents_ValidateIdentEvent e);
    public delegate void _DLorraNexEvents_LookupBtnPressedEventHandler(object sender, _DLorraNexEvents_LookupBtnPressedEvent e);
    public delegate void _DLorraNexEvents_UseMultipleIdsChangedEventHandler(object sender, _DLorraNexEvents_UseMultipleIdsChangedEvent e);
    public delegate void _DLorraNexEvents_ApiThreadStartEventHandler(object sender, _DLorraNexEvents_ApiThreadStartEvent e);
    public delegate void _DLorraNexEvents_ApiThreadReturnEventHandler(object sender, _DLorraNexEvents_ApiThreadReturnEvent e);
}
