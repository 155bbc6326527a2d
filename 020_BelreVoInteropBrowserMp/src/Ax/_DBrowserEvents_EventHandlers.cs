/*
 * Gives each event of the browser host control a .NET-style handler shape: the sender object plus
 * one event-arguments object, in place of the flat COM parameter list. Each delegate takes its own
 * _DBrowserEvents_*Event type. The names repeat those of the delegates in
 * BelreVo.Interop.BrowserMp, which take the COM parameters directly, so a file that imports both
 * namespaces has to qualify them.
 */
namespace BelreVo.Interop.BrowserMp.Ax
{
  /// <summary>
  /// Handlers of AxBrowserMp's events: the host control as sender, and the event's arguments,
  /// which carry back what the handler sets.
  /// </summary>
  public delegate void _DBrowserEvents_AddressChangedEventHandler(object sender, _DBrowserEvents_AddressChangedEvent e);

  /// <summary>
  /// The COM Browse passes cancel by reference, but this shape has no by-reference parameter, so
  /// any value sent back can only travel on e.
  /// </summary>
  public delegate void _DBrowserEvents_BrowseEventHandler(object sender, _DBrowserEvents_BrowseEvent e);

  public delegate void _DBrowserEvents_ContextMenuEventHandler(object sender, _DBrowserEvents_ContextMenuEvent e);

  /// <summary>
  /// Result and exception come back by reference on the COM side; here both have to ride on e.
  /// </summary>
  public delegate void _DBrowserEvents_FunctionCalledEventHandler(object sender, _DBrowserEvents_FunctionCalledEvent e);

  public delegate void _DBrowserEvents_PromiseFunctionCalledEventHandler(object sender, _DBrowserEvents_PromiseFunctionCalledEvent e);

  public delegate void _DBrowserEvents_LoadEndedEventHandler(object sender, _DBrowserEvents_LoadEndedEvent e);

  public delegate void _DBrowserEvents_LoadFailedEventHandler(object sender, _DBrowserEvents_LoadFailedEvent e);

  public delegate void _DBrowserEvents_TitleChangedEventHandler(object sender, _DBrowserEvents_TitleChangedEvent e);

  public delegate void _DBrowserEvents_ContextMenuExEventHandler(object sender, _DBrowserEvents_ContextMenuExEvent e);

  public delegate void _DBrowserEvents_JavaScriptConsoleMessageEventHandler(object sender, _DBrowserEvents_JavaScriptConsoleMessageEvent e);

  /// <summary>
  /// On the COM side PrintOptions carries ten by-reference values, so e is their only route here.
  /// </summary>
  public delegate void _DBrowserEvents_PrintOptionsEventHandler(object sender, _DBrowserEvents_PrintOptionsEvent e);

  public delegate void _DBrowserEvents_PopupCreatedEventHandler(object sender, _DBrowserEvents_PopupCreatedEvent e);

  public delegate void _DBrowserEvents_DownloadStartedEventHandler(object sender, _DBrowserEvents_DownloadStartedEvent e);

  public delegate void _DBrowserEvents_StatusChangedEventHandler(object sender, _DBrowserEvents_StatusChangedEvent e);

  public delegate void _DBrowserEvents_NavStateChangedEventHandler(object sender, _DBrowserEvents_NavStateChangedEvent e);

  public delegate void _DBrowserEvents_FocusTakenEventHandler(object sender, _DBrowserEvents_FocusTakenEvent e);

  /// <summary>
  /// FocusSet's cancel is also by reference on the COM side, so it too has to come back through e.
  /// </summary>
  public delegate void _DBrowserEvents_FocusSetEventHandler(object sender, _DBrowserEvents_FocusSetEvent e);

  public delegate void _DBrowserEvents_ContentsSizeChangedEventHandler(object sender, _DBrowserEvents_ContentsSizeChangedEvent e);

  public delegate void _DBrowserEvents_PropertyGetEventHandler(object sender, _DBrowserEvents_PropertyGetEvent e);

  public delegate void _DBrowserEvents_PropertySetEventHandler(object sender, _DBrowserEvents_PropertySetEvent e);

  public delegate void _DBrowserEvents_AsyncPropertyGetEventHandler(object sender, _DBrowserEvents_AsyncPropertyGetEvent e);

  public delegate void _DBrowserEvents_AsyncPropertySetEventHandler(object sender, _DBrowserEvents_AsyncPropertySetEvent e);

  public delegate void _DBrowserEvents_EventGetEventHandler(object sender, _DBrowserEvents_EventGetEvent e);

  public delegate void _DBrowserEvents_EventSetEventHandler(object sender, _DBrowserEvents_EventSetEvent e);
}
