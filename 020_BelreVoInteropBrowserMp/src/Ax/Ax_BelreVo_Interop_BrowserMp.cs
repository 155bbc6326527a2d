/*
 * Wraps a COM browser control in a Windows Forms control built on AxHost, so a form can host it,
 * call its members and handle its events as ordinary .NET events. AxHost calls AttachInterfaces to
 * cast the created control to _DBrowser and store it in ocx. Until that has succeeded, every
 * property and method throws InvalidActiveXStateException; after it, each one forwards straight to
 * the control. CreateSink connects a multicaster, handed this wrapper, to the control's
 * _DBrowserEvents connection point, and the internal RaiseOn methods fire the matching public
 * events. The classes after the wrapper are argument holders whose public fields handlers can read
 * and write.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace BelreVo.Interop.BrowserMp.Ax
{
  /// <summary>
  /// The constructor below passes the same CLSID string to AxHost, which uses it to create the
  /// control, so the attribute and the constructor argument must be changed together.
  /// </summary>
  [AxHost.ClsidAttribute("{fbacfe63-cd2c-41d7-8f9c-857380f254ee}")]
  [DesignTimeVisible(true)]
  [DefaultEvent("AddressChanged")]
  public class AxBrowserMp : AxHost
  {
    /// <summary>
    /// Set only by AttachInterfaces, and stays null if GetOcx returns nothing or the cast fails,
    /// because that exception is swallowed; every public member tests it before forwarding.
    /// </summary>
    _DBrowser ocx = null;
    /// <summary>
    /// Created in CreateSink with a reference to this wrapper and then registered with the control
    /// as the receiver of its _DBrowserEvents calls.
    /// </summary>
    AxBrowserMpEventMulticaster eventMulticaster;
    /// <summary>
    /// Stays null if CreateSink fails before the connection is made; DetachSink then gets a
    /// NullReferenceException, which its catch block swallows.
    /// </summary>
    AxHost.ConnectionPointCookie cookie;

    /// <summary>
    /// Create a new instance of the <see cref="BelreVo.Interop.BrowserMp.Ax.AxBrowserMp"/> class.
    /// </summary>
    public AxBrowserMp() : base("fbacfe63-cd2c-41d7-8f9c-857380f254ee") { }

    /// <summary>
    /// Hidden keeps the Forms designer from writing this value into generated code, since it can
    /// only be read or set once the live control is attached; DispId 18 ties it to the control's
    /// dispatch member.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DispId(18)]
    public virtual double ZoomLevel
    {
      get
      {
        if(ocx == null)
        {
          // The member name and the invoke kind go into the exception so the message shows which
          // access failed; every guarded member below follows the same pattern with its own name.
          throw new AxHost.InvalidActiveXStateException("ZoomLevel", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
        }
        // Returns whatever the control reports, with no caching, so each read is a separate COM
        // call.
        return ocx.ZoomLevel;
      }
      set
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("ZoomLevel", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
        }
        // The value is passed through unchanged, with no range check here; any limits are the
        // control's to enforce.
        ocx.ZoomLevel = value;
      }
    }

    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DispId(21)]
    public virtual bool CanGoBack
    {
      // Read-only here; the same state is also pushed to handlers through NavStateChanged as
      // canGoBack and canGoForward.
      get
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("CanGoBack", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
        }
        return ocx.CanGoBack;
      }
    }

    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DispId(22)]
    public virtual bool CanGoForward
    {
      get
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("CanGoForward", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
        }
        return ocx.CanGoForward;
      }
    }

    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DispId(26)]
    public virtual bool EnableFindFeature
    {
      get
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("EnableFindFeature", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
        }
        return ocx.EnableFindFeature;
      }
      set
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("EnableFindFeature", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
        }
        ocx.EnableFindFeature = value;
      }
    }

    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DispId(41)]
    public virtual bool EnableFocusStealFeature
    {
      get
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("EnableFocusStealFeature", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
        }
        return ocx.EnableFocusStealFeature;
      }
      set
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("EnableFocusStealFeature", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
        }
        ocx.EnableFocusStealFeature = value;
      }
    }

    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DispId(42)]
    public virtual bool EnableErrorPageLoadFeature
    {
      get
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("EnableErrorPageLoadFeature", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
        }
        return ocx.EnableErrorPageLoadFeature;
      }
      set
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("EnableErrorPageLoadFeature", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
        }
        ocx.EnableErrorPageLoadFeature = value;
      }
    }

    /// <summary>
    /// Read-only, like WindowHeight below; the only setter-like member for size is SetSize.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DispId(38)]
    public virtual int WindowWidth
    {
      get
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("WindowWidth", ActiveXInvokeKind.PropertyGet);
        }
        return ocx.WindowWidth;
      }
    }

    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DispId(39)]
    public virtual int WindowHeight
    {
      get
      {
        if(ocx == null)
        {
          throw new AxHost.InvalidActiveXStateException("WindowHeight", ActiveXInvokeKind.PropertyGet);
        }
        return ocx.WindowHeight;
      }
    }

    /// <summary>
    /// Each event stays null until someone subscribes, and is fired only through its RaiseOn method
    /// further down; FocusGained, LoadStarted, Close, JSContextCreated, JSContextReleased and
    /// AfterCreated use plain EventHandler and carry no data.
    /// </summary>
    public event _DBrowserEvents_AddressChangedEventHandler AddressChanged;
    public event _DBrowserEvents_BrowseEventHandler Browse;
    public event _DBrowserEvents_ContextMenuEventHandler ContextMenuEvent;
    public event EventHandler FocusGained;
    public event _DBrowserEvents_FunctionCalledEventHandler FunctionCalled;
    public event _DBrowserEvents_PromiseFunctionCalledEventHandler PromiseFunctionCalled;
    public event _DBrowserEvents_LoadEndedEventHandler LoadEnded;
    public event _DBrowserEvents_LoadFailedEventHandler LoadFailed;
    public event EventHandler LoadStarted;
    public event _DBrowserEvents_TitleChangedEventHandler TitleChanged;
    public event _DBrowserEvents_ContextMenuExEventHandler ContextMenuEx;
    public event _DBrowserEvents_JavaScriptConsoleMessageEventHandler JavaScriptConsoleMessage;
    public event _DBrowserEvents_PrintOptionsEventHandler PrintOptions;
    public event EventHandler Close;
    public event _DBrowserEvents_PopupCreatedEventHandler PopupCreated;
    public event _DBrowserEvents_DownloadStartedEventHandler DownloadStarted;
    public event _DBrowserEvents_StatusChangedEventHandler StatusChanged;
    public event _DBrowserEvents_NavStateChangedEventHandler NavStateChanged;
    public event _DBrowserEvents_FocusTakenEventHandler FocusTaken;
    public event _DBrowserEvents_FocusSetEventHandler FocusSet;
    public event _DBrowserEvents_ContentsSizeChangedEventHandler ContentsSizeChanged;
    public event _DBrowserEvents_PropertyGetEventHandler PropertyGet;
    public event _DBrowserEvents_PropertySetEventHandler PropertySet;
    public event _DBrowserEvents_AsyncPropertyGetEventHandler AsyncPropertyGet;
    public event _DBrowserEvents_AsyncPropertySetEventHandler AsyncPropertySet;
    public event _DBrowserEvents_EventGetEventHandler EventGet;
    public event _DBrowserEvents_EventSetEventHandler EventSet;
    public event EventHandler JSContextCreated;
    public event EventHandler JSContextReleased;
    public event EventHandler AfterCreated;

    public virtual void Copy()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Copy", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Copy();
    }

    public virtual void Cut()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Cut", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Cut();
    }

    public virtual void Delete()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Delete", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Delete();
    }

    /// <summary>
    /// The script text goes to the control as is; no result comes back through this call.
    /// </summary>
    public virtual void Execute(string javaScript)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Execute", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Execute(javaScript);
    }

    public virtual void GoBack()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("GoBack", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.GoBack();
    }

    public virtual void GoForward()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("GoForward", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.GoForward();
    }

    /// <summary>
    /// This overload reaches the control through reflection rather than a direct call, passing the
    /// URL with empty strings for the post data and headers.
    /// </summary>
    public virtual void LoadUrl(string url)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("LoadUrl", ActiveXInvokeKind.MethodInvoke);
      }
      // GetMethod with only a name throws AmbiguousMatchException if _DBrowser ever declares more
      // than one LoadUrl, and returns null if it declares none.
      System.Type ocxType = typeof(_DBrowser);
      System.Reflection.MethodInfo mi = ocxType.GetMethod("LoadUrl");

      // The array must match the parameter list of the single LoadUrl found, so for url "a" it is
      // { "a", "", "" }, three strings in order.
      object[] param = new object[] { url, "", "" };
      // Unlike the three-argument overload, an exception thrown by the control arrives wrapped in
      // a TargetInvocationException, so callers catching errors must unwrap InnerException.
      mi.Invoke(ocx, param);
    }

    /// <summary>
    /// Direct typed call; postData and headers go through untouched, so null here reaches the
    /// control as null rather than as an empty string.
    /// </summary>
    public virtual void LoadUrl(string url, string postData, string headers)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("LoadUrl", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.LoadUrl(url, postData, headers);
    }

    public virtual void Paste()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Paste", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Paste();
    }

    public virtual void Print()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Print", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Print();
    }

    public virtual void Redo()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Redo", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Redo();
    }

    public virtual void RegisterFunction(string functionName, string namespaceName)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("RegisterFunction", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.RegisterFunction(functionName, namespaceName);
    }

    public virtual void RegisterPublicFunction(string functionName, string namespaceName)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("RegisterPublicFunction", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.RegisterPublicFunction(functionName, namespaceName);
    }

    public virtual void RegisterPublicEvent(string eventName, string namespaceName)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("RegisterPublicEvent", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.RegisterPublicEvent(eventName, namespaceName);
    }

    public virtual void Reload()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Reload", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Reload();
    }

    public virtual void ForceReload()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("ForceReload", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.ForceReload();
    }

    public virtual void SelectAll()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("SelectAll", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.SelectAll();
    }

    public virtual void StopLoad()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("StopLoad", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.StopLoad();
    }

    public virtual void Undo()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("Undo", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.Undo();
    }

    public virtual void ViewSource()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("ViewSource", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.ViewSource();
    }

    /// <summary>
    /// The source text and target name both go to the control unchanged.
    /// </summary>
    public virtual void LoadSourceString(string sourceString, string target)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("LoadSourceString", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.LoadSourceString(sourceString, target);
    }

    /// <summary>
    /// The argument array is handed over as is, so its layout for each AuthType is set by the
    /// control.
    /// </summary>
    public virtual void SetAuthentication(AuthType authType, System.Array authArgs)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("SetAuthentication", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.SetAuthentication(authType, authArgs);
    }

    public virtual void LaunchInspector()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("LaunchInspector", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.LaunchInspector();
    }

    public virtual void RegisterProperty(string propertyName, string namespaceName, PropertyAccessType propertyAccessType)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("RegisterProperty", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.RegisterProperty(propertyName, namespaceName, propertyAccessType);
    }

    public virtual void ForceGarbageCollection()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("ForceGarbageCollection", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.ForceGarbageCollection();
    }

    public virtual void ShowFindDialog()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("ShowFindDialog", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.ShowFindDialog();
    }

    /// <summary>
    /// Deprecated. Domain whitelisting has been removed. This method is a no-op.
    /// </summary>
    [Obsolete("Deprecated. Domain whitelisting has been removed. This method is a no-op.")]
    public virtual void DisableDomainWhitelisting(bool disableWhitelisting)
    {
      // The guard still applies, so calling this with no control attached throws even though the
      // summary describes the method as doing nothing.
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("DisableDomainWhitelisting", ActiveXInvokeKind.MethodInvoke);
      }
      // The call still reaches the control; any effect it has there is up to the control.
      ocx.DisableDomainWhitelisting(disableWhitelisting);
    }

    public virtual void DisableSecureWhitelisting(bool disableWhitelisting)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("DisableSecureWhitelisting", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.DisableSecureWhitelisting(disableWhitelisting);
    }

    public virtual void StartDownload(string url)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("StartDownload", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.StartDownload(url);
    }

    public virtual void RegisterEvent(string eventName, string namespaceName)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("RegisterEvent", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.RegisterEvent(eventName, namespaceName);
    }

    public virtual void OnScreenPositionChanging()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("OnScreenPositionChanging", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.OnScreenPositionChanging();
    }

    public virtual void DisableJavascriptApi(bool disableJavascriptApi)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("DisableJavascriptApi", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.DisableJavascriptApi(disableJavascriptApi);
    }

    public virtual void SetFocus(bool setFocus)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("SetFocus", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.SetFocus(setFocus);
    }

    /// <summary>
    /// Both the filter array and the callback object cross to the control unchanged;
    /// EndEventTracing takes a file name and a callback the same way.
    /// </summary>
    public virtual void StartEventTracing(System.Array filters, object _callback)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("StartEventTracing", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.StartEventTracing(filters, _callback);
    }

    public virtual void EndEventTracing(string filename, object _callback)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("EndEventTracing", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.EndEventTracing(filename, _callback);
    }

    public virtual void SetWindowPosToZero()
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("SetWindowPosToZero", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.SetWindowPosToZero();
    }

    public virtual void SetSize(int width, int height)
    {
      if(ocx == null)
      {
        throw new AxHost.InvalidActiveXStateException("SetSize", ActiveXInvokeKind.MethodInvoke);
      }
      ocx.SetSize(width, height);
    }

    /// <summary>
    /// AxHost calls this to hook up events; the wrapper reference handed to the multicaster is what
    /// gives it access to the internal RaiseOn methods.
    /// </summary>
    protected override void CreateSink()
    {
      try
      {
        // Built before the connection so the multicaster already exists when the control can start
        // calling it.
        eventMulticaster = new AxBrowserMpEventMulticaster(this);
        // Registers the multicaster at the control's _DBrowserEvents connection point; if this
        // throws, the exception is swallowed and cookie keeps its previous value, so no events
        // reach subscribers.
        cookie = new AxHost.ConnectionPointCookie(ocx, eventMulticaster, typeof(_DBrowserEvents));
      }
      catch (Exception) { }

    }

    protected override void DetachSink()
    {
      try
      {
        // Ends the connection made in CreateSink; a failure here, including a null cookie, is
        // swallowed so teardown carries on.
        cookie.Disconnect();
      }
      catch (Exception) { }

    }

    protected override void AttachInterfaces()
    {
      try
      {
        // The one place ocx is assigned; on any exception the catch block leaves ocx as it was, so
        // the guarded members keep throwing InvalidActiveXStateException.
        ocx = (_DBrowser)GetOcx();

      }
      catch (Exception) { }
    }

    /// <summary>
    /// Internal, so only code in this assembly can fire the event; with no subscribers the call
    /// does nothing, and each RaiseOn method below follows the same check-then-invoke shape for its
    /// own event.
    /// </summary>
    internal void RaiseOnAddressChanged(object sender, _DBrowserEvents_AddressChangedEvent e)
    {
      if ((AddressChanged != null))
      {
        AddressChanged(sender, e);
      }
    }

    /// <summary>
    /// Every subscriber gets the same argument object, so a cancel value set by one handler is seen
    /// by the handlers after it and by whoever reads the object afterwards.
    /// </summary>
    internal void RaiseOnBrowse(object sender, _DBrowserEvents_BrowseEvent e)
    {
      if ((Browse != null))
      {
        Browse(sender, e);
      }
    }

    internal void RaiseOnContextMenuEvent(object sender, _DBrowserEvents_ContextMenuEvent e)
    {
      if ((ContextMenuEvent != null))
      {
        ContextMenuEvent(sender, e);
      }
    }

    internal void RaiseOnFocusGained(object sender, EventArgs e)
    {
      if ((FocusGained != null))
      {
        FocusGained(sender, e);
      }
    }

    /// <summary>
    /// Handlers fill in result or exception on the shared argument object; both stay null unless
    /// some handler assigns them.
    /// </summary>
    internal void RaiseOnFunctionCalled(object sender, _DBrowserEvents_FunctionCalledEvent e)
    {
      if ((FunctionCalled != null))
      {
        FunctionCalled(sender, e);
      }
    }

    /// <summary>
    /// The success and failure objects arrive already set by the constructor, so handlers receive
    /// them rather than filling them in.
    /// </summary>
    internal void RaiseOnPromiseFunctionCalled(object sender, _DBrowserEvents_PromiseFunctionCalledEvent e)
    {
      if ((PromiseFunctionCalled != null))
      {
        PromiseFunctionCalled(sender, e);
      }
    }

    internal void RaiseOnLoadEnded(object sender, _DBrowserEvents_LoadEndedEvent e)
    {
      if ((LoadEnded != null))
      {
        LoadEnded(sender, e);
      }
    }

    internal void RaiseOnLoadFailed(object sender, _DBrowserEvents_LoadFailedEvent e)
    {
      if ((LoadFailed != null))
      {
        LoadFailed(sender, e);
      }
    }

    internal void RaiseOnLoadStarted(object sender, EventArgs e)
    {
      if ((LoadStarted != null))
      {
        LoadStarted(sender, e);
      }
    }

    internal void RaiseOnTitleChanged(object sender, _DBrowserEvents_TitleChangedEvent e)
    {
      if ((TitleChanged != null))
      {
        TitleChanged(sender, e);
      }
    }

    internal void RaiseOnContextMenuEx(object sender, _DBrowserEvents_ContextMenuExEvent e)
    {
      if ((ContextMenuEx != null))
      {
        ContextMenuEx(sender, e);
      }
    }

    internal void RaiseOnJavaScriptConsoleMessage(object sender, _DBrowserEvents_JavaScriptConsoleMessageEvent e)
    {
      if ((JavaScriptConsoleMessage != null))
      {
        JavaScriptConsoleMessage(sender, e);
      }
    }

    internal void RaiseOnPrintOptions(object sender, _DBrowserEvents_PrintOptionsEvent e)
    {
      if ((PrintOptions != null))
      {
        PrintOptions(sender, e);
      }
    }

    internal void RaiseOnClose(object sender, EventArgs e)
    {
      if ((Close != null))
      {
        Close(sender, e);
      }
    }

    internal void RaiseOnPopupCreated(object sender, _DBrowserEvents_PopupCreatedEvent e)
    {
      if ((PopupCreated != null))
      {
        PopupCreated(sender, e);
      }
    }

    internal void RaiseOnDownloadStarted(object sender, _DBrowserEvents_DownloadStartedEvent e)
    {
      if ((DownloadStarted != null))
      {
        DownloadStarted(sender, e);
      }
    }

    internal void RaiseOnStatusChanged(object sender, _DBrowserEvents_StatusChangedEvent e)
    {
      if ((StatusChanged != null))
      {
        StatusChanged(sender, e);
      }
    }

    internal void RaiseOnNavStateChanged(object sender, _DBrowserEvents_NavStateChangedEvent e)
    {
      if ((NavStateChanged != null))
      {
        NavStateChanged(sender, e);
      }
    }

    internal void RaiseOnFocusTaken(object sender, _DBrowserEvents_FocusTakenEvent e)
    {
      if ((FocusTaken != null))
      {
        FocusTaken(sender, e);
      }
    }

    internal void RaiseOnFocusSet(object sender, _DBrowserEvents_FocusSetEvent e)
    {
      if ((FocusSet != null))
      {
        FocusSet(sender, e);
      }
    }

    internal void RaiseOnContentsSizeChanged(object sender, _DBrowserEvents_ContentsSizeChangedEvent e)
    {
      if ((ContentsSizeChanged != null))
      {
        ContentsSizeChanged(sender, e);
      }
    }

    /// <summary>
    /// As with FunctionCalled, the argument object is shared across all subscribers, so changes
    /// made by one handler are visible to the next.
    /// </summary>
    internal void RaiseOnPropertyGet(object sender, _DBrowserEvents_PropertyGetEvent e)
    {
      if ((PropertyGet != null))
      {
        PropertyGet(sender, e);
      }
    }

    internal void RaiseOnPropertySet(object sender, _DBrowserEvents_PropertySetEvent e)
    {
      if ((PropertySet != null))
      {
        PropertySet(sender, e);
      }
    }

    internal void RaiseOnAsyncPropertyGet(object sender, _DBrowserEvents_AsyncPropertyGetEvent e)
    {
      if ((AsyncPropertyGet != null))
      {
        AsyncPropertyGet(sender, e);
      }
    }

    internal void RaiseOnAsyncPropertySet(object sender, _DBrowserEvents_AsyncPropertySetEvent e)
    {
      if ((AsyncPropertySet != null))
      {
        AsyncPropertySet(sender, e);
      }
    }

    internal void RaiseOnEventGet(object sender, _DBrowserEvents_EventGetEvent e)
    {
      if ((EventGet != null))
      {
        EventGet(sender, e);
      }
    }

    internal void RaiseOnEventSet(object sender, _DBrowserEvents_EventSetEvent e)
    {
      if ((EventSet != null))
      {
        EventSet(sender, e);
      }
    }

    internal void RaiseOnJSContextCreated(object sender, EventArgs e)
    {
      if ((JSContextCreated != null))
      {
        JSContextCreated(sender, e);
      }
    }

    internal void RaiseOnJSContextReleased(object sender, EventArgs e)
    {
      if ((JSContextReleased != null))
      {
        JSContextReleased(sender, e);
      }
    }

    internal void RaiseOnAfterCreated(object sender, EventArgs e)
    {
      if ((AfterCreated != null))
      {
        AfterCreated(sender, e);
      }
    }
  }

  // ==========================================================================
  // Event Argument Class

  public class _DBrowserEvents_AddressChangedEvent
  {
    /// <summary>
    /// A public field, not a property, so handlers can read it and also overwrite it.
    /// </summary>
    public string url;

    public _DBrowserEvents_AddressChangedEvent(string url)
    {
      this.url = url;
    }
  }

  public class _DBrowserEvents_BrowseEvent
  {
    /// <summary>
    /// Together with postData and type, set once by the constructor; cancel is the only field the
    /// constructor leaves alone.
    /// </summary>
    public string url;
    public string postData;
    public BrowseType type;
    /// <summary>
    /// Starts false and is never set by the constructor, so it changes only if a handler writes it.
    /// </summary>
    public bool cancel = false;

    public _DBrowserEvents_BrowseEvent(string url, string postData, BrowseType type)
    {
      this.url = url;
      this.postData = postData;
      this.type = type;
    }
  }

  public class _DBrowserEvents_ContextMenuEvent
  {
    public int x;
    public int y;

    public _DBrowserEvents_ContextMenuEvent(int x, int y)
    {
      this.x = x;
      this.y = y;
    }
  }

  public class _DBrowserEvents_FunctionCalledEvent
  {
    public string functionName;
    public string namespaceName;
    /// <summary>
    /// Passed through as a plain object, so its shape is whatever the control sends.
    /// </summary>
    public object arguments;
    /// <summary>
    /// Not set by the constructor, so it is null until a handler assigns it.
    /// </summary>
    public object result;
    /// <summary>
    /// Also left null by the constructor; a handler sets it in the same way as result.
    /// </summary>
    public string exception;

    public _DBrowserEvents_FunctionCalledEvent(string functionName, string namespaceName, object arguments)
    {
      this.functionName = functionName;
      this.namespaceName = namespaceName;
      this.arguments = arguments;
    }
  }

  public class _DBrowserEvents_PromiseFunctionCalledEvent
  {
    public string functionName;
    public string namespaceName;
    public object arguments;
    /// <summary>
    /// Stored alongside failure as plain objects from the constructor and not interpreted anywhere
    /// in this file.
    /// </summary>
    public object success;
    public object failure;

    public _DBrowserEvents_PromiseFunctionCalledEvent(string functionName, string namespaceName, object arguments, object success, object failure)
    {
      this.functionName = functionName;
      this.namespaceName = namespaceName;
      this.arguments = arguments;
      this.success = success;
      this.failure = failure;
    }
  }

  public class _DBrowserEvents_LoadEndedEvent
  {
    /// <summary>
    /// An int code passed from the control, stored unchanged.
    /// </summary>
    public int status;

    public _DBrowserEvents_LoadEndedEvent(int status)
    {
      this.status = status;
    }
  }

  public class _DBrowserEvents_LoadFailedEvent
  {
    public string url;
    /// <summary>
    /// Stored alongside the URL that failed, as an int with no mapping applied here.
    /// </summary>
    public int errorCode;

    public _DBrowserEvents_LoadFailedEvent(string url, int errorCode)
    {
      this.url = url;
      this.errorCode = errorCode;
    }
  }

  public class _DBrowserEvents_TitleChangedEvent
  {
    public string title;

    public _DBrowserEvents_TitleChangedEvent(string title)
    {
      this.title = title;
    }
  }

  public class _DBrowserEvents_ContextMenuExEvent
  {
    public object context;

    public _DBrowserEvents_ContextMenuExEvent(object context)
    {
      this.context = context;
    }
  }

  public class _DBrowserEvents_JavaScriptConsoleMessageEvent
  {
    public int level;
    public string message;
    public string sourceString;
    public int line;

    public _DBrowserEvents_JavaScriptConsoleMessageEvent(int level, string message, string sourceString, int line)
    {
      this.level = level;
      this.message = message;
      this.sourceString = sourceString;
      this.line = line;
    }
  }

  public class _DBrowserEvents_PrintOptionsEvent
  {
    /// <summary>
    /// All ten print settings come in through the constructor and stay public, so a handler can
    /// read or change any of them on the shared object.
    /// </summary>
    public PageOrientation orientation;
    public PageType type;
    public double length;
    public double width;
    public double leftMargin;
    public double topMargin;
    public double rightMargin;
    public double bottomMargin;
    public double headerMargin;
    public double footerMargin;

    public _DBrowserEvents_PrintOptionsEvent(PageOrientation orientation, PageType type, double length, double width, double leftMargin, double topMargin, double rightMargin, double bottomMargin, double headerMargin, double footerMargin)
    {
      this.orientation = orientation;
      this.type = type;
      this.length = length;
      this.width = width;
      this.leftMargin = leftMargin;
      this.topMargin = topMargin;
      this.rightMargin = rightMargin;
      this.bottomMargin = bottomMargin;
      this.headerMargin = headerMargin;
      this.footerMargin = footerMargin;
    }
  }

  public class _DBrowserEvents_PopupCreatedEvent
  {
    /// <summary>
    /// Passed as a plain object; this class neither casts nor checks it.
    /// </summary>
    public object popupBrowser;
    /// <summary>
    /// Each position and size value is paired with its own bool field (xSet, ySet, widthSet,
    /// heightSet), all stored exactly as received.
    /// </summary>
    public int x;
    public bool xSet;
    public int y;
    public bool ySet;
    public int width;
    public bool widthSet;
    public int height;
    public bool heightSet;
    public bool isPopup;
    /// <summary>
    /// The array is stored as received, so handlers see the same instance that was passed in.
    /// </summary>
    public System.Array additionalFeatures;

    public _DBrowserEvents_PopupCreatedEvent(object popupBrowser, int x, bool xSet, int y, bool ySet, int width, bool widthSet, int height, bool heightSet, bool isPopup, System.Array additionalFeatures)
    {
      this.popupBrowser = popupBrowser;
      this.x = x;
      this.xSet = xSet;
      this.y = y;
      this.ySet = ySet;
      this.width = width;
      this.widthSet = widthSet;
      this.height = height;
      this.heightSet = heightSet;
      this.isPopup = isPopup;
      this.additionalFeatures = additionalFeatures;
    }
  }

  public class _DBrowserEvents_DownloadStartedEvent
  {
    public object downloader;
    public string serverFilename;
    /// <summary>
    /// An unsigned 64-bit size, so values above int and long ranges still fit.
    /// </summary>
    public ulong serverFileSize;
    /// <summary>
    /// The initializer is overwritten at once by the constructor, so the starting value is whatever
    /// the caller passes, unlike the cancel field on the browse arguments.
    /// </summary>
    public bool cancel = false;

    public _DBrowserEvents_DownloadStartedEvent(object downloader, string serverFilename, ulong serverFileSize, bool cancel)
    {
      this.downloader = downloader;
      this.serverFilename = serverFilename;
      this.serverFileSize = serverFileSize;
      // Copies the caller's cancel flag, so a download can arrive already marked cancelled before
      // any handler runs.
      this.cancel = cancel;
    }
  }

  public class _DBrowserEvents_StatusChangedEvent
  {
    public string text;

    public _DBrowserEvents_StatusChangedEvent(string text)
    {
      this.text = text;
    }
  }

  public class _DBrowserEvents_NavStateChangedEvent
  {
    /// <summary>
    /// These three flags arrive together in one event, so a handler can update back, forward and
    /// loading state in a single step instead of polling CanGoBack and CanGoForward.
    /// </summary>
    public bool canGoBack;
    public bool canGoForward;
    public bool isLoading;

    public _DBrowserEvents_NavStateChangedEvent(bool canGoBack, bool canGoForward, bool isLoading)
    {
      this.canGoBack = canGoBack;
      this.canGoForward = canGoForward;
      this.isLoading = isLoading;
    }
  }


}
