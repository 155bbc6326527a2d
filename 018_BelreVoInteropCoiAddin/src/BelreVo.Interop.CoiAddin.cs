using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

[assembly: AssemblyVersion("2016.75.2.0")]

namespace BelreVo.Interop.CoiAddin
{
  #region IOfficeAddin Interface
  /// <summary>
  /// Ribbon interface for the add-in, exposed as a COM compatible interface
  /// that defines the callbacks the host calls for Click, Visible, etc.
  /// </summary>
  [ComImport, Guid("7659D341-6565-4FB3-A54D-134F7DDF9847"), TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
  public interface IOfficeAddin
  {
    /// <summary>
    /// Returns the director object of the add-in.
    /// </summary>
    /// <returns>The object of type ICoiDirector.</returns>
    [DispId(1), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.Interface)]
    ICoiDirector GetCoiDirector();
    /// <summary>
    /// Callback for a ribbon button click.
    /// </summary>
    /// <param term='pRibbonControl'>
    /// The ribbon control that was clicked.
    /// </param>
    /// <param term='flipVal'>
    /// Optional flag passed along with the click.
    /// </param>
    [DispId(2), MethodImpl(MethodImplOptions.InternalCall)]
    void CoiButtonClicked([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl, [In, Optional] bool flipVal);
    /// <summary>
    /// Trigger Ribbon to load global button icons.
    /// </summary>
    /// <param term='pImgId'>
    /// Tag representing the image to be loaded.
    /// </param>
    /// <returns>
    /// Returns the picture for the specified image tag.
    /// </returns>
    [DispId(3), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.Interface)]
    [return: ComAliasName("stdole.IPictureDisp")]
    stdole.IPictureDisp CoiLoadOffice12Images([In, MarshalAs(UnmanagedType.BStr)] string pImgId);
    /// <summary>
    /// Callback for Ribbon loading.
    /// </summary>
    /// <param term='pRibbonUI'>
    /// The ribbon UI object.
    /// </param>
    [DispId(4), MethodImpl(MethodImplOptions.InternalCall)]
    void CoiOnRibbonLoad([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonUI);
    /// <summary>
    /// Callback for ribbon commands that have been repurposed.
    /// </summary>
    /// <param term='pRibbonControl'>
    /// The ribbon control of the repurposed command.
    /// </param>
    /// <param term='cancelDefault'>
    /// Allows the handler to cancel the default behavior of the command.
    /// </param>
    [DispId(5), MethodImpl(MethodImplOptions.InternalCall)]
    void RepurposedCommandHandler([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object cancelDefault);
    /// <summary>
    /// Returns the version of Microsoft Office that is running.
    /// </summary>
    /// <returns>
    /// The version of Microsoft Office that is currently running.
    /// </returns>
    [DispId(6), MethodImpl(MethodImplOptions.InternalCall)]
    int GetOfficeVersion();
    /// <summary>
    /// Ribbon callback for the description.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// String that represents the description.
    /// </returns>
    [DispId(1610743814), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetDescription([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Handles enabling and disabling Ribbon buttons.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// <c>true</c> if enabled; otherwise, <c>false</c>.
    /// </returns>
    [DispId(1610743815), MethodImpl(MethodImplOptions.InternalCall)]
    bool GetEnabled([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Ribbon callback for the image.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// The image of the specified control.
    /// </returns>
    [DispId(1610743816), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.Interface)]
    [return: ComAliasName("stdole.IPictureDisp")]
    stdole.IPictureDisp GetImage([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Ribbon callback for the color swatch image of a control.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// The color swatch image for the specified control.
    /// </returns>
    [DispId(1610743817), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.Interface)]
    [return: ComAliasName("stdole.IPictureDisp")]
    stdole.IPictureDisp GetColorSwatch([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Ribbon callback for the built-in image id.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// The built-in image id of the specified control.
    /// </returns>
    [DispId(1610743818), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetImageMso([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Ribbon callback for the keytip.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// The keytip for the specified control.
    /// </returns>
    [DispId(1610743819), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetKeytip([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Handles displaying Ribbon strings and labels.
    /// </summary>
    /// <returns>
    /// Display text for the control.
    /// </returns>
    [DispId(1610743820), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetLabel([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Handles toggling Ribbon items when they are pressed.
    /// </summary>
    /// <returns>
    /// <c>true</c> if pressed; otherwise, <c>false</c>.
    /// </returns>
    [DispId(1610743821), MethodImpl(MethodImplOptions.InternalCall)]
    bool GetPressed([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Ribbon callback for the screentip.
    /// </summary>
    /// <param term='pRibbonControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// The screentip for the specified control.
    /// </returns>
    [DispId(1610743822), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetScreentip([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl);
    /// <summary>
    /// Displays images in the Ribbon.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// <c>true</c> if images can show; otherwise, <c>false</c>.
    /// </returns>
    [DispId(1610743823), MethodImpl(MethodImplOptions.InternalCall)]
    bool GetShowImage([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Handles displaying Ribbon strings and labels.
    /// </summary>
    /// <returns>
    /// <c>true</c> if labels are shown; otherwise, <c>false</c>.
    /// </returns>
    [DispId(1610743824), MethodImpl(MethodImplOptions.InternalCall)]
    bool GetShowLabel([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Ribbon callback for the supertip.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// The supertip for the specified control.
    /// </returns>
    [DispId(1610743825), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetSupertip([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Sets the text that appears in the Ribbon.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// The ribbon text for the specified control.
    /// </returns>
    [DispId(1610743826), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetText([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Handles displaying Ribbon strings and labels.
    /// </summary>
    /// <returns>
    /// Title text for the control.
    /// </returns>
    [DispId(1610743827), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetTitle([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Handles showing and hiding Ribbon controls.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// <c>true</c> if toggled visible; otherwise, <c>false</c>.
    /// </returns>
    [DispId(1610743828), MethodImpl(MethodImplOptions.InternalCall)]
    bool GetVisible([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Ribbon callback for the XML content of a control.
    /// </summary>
    /// <param term='pControl'>
    /// The ribbon control.
    /// </param>
    /// <returns>
    /// The XML of the specified control.
    /// </returns>
    [DispId(1610743829), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetContent([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);
    /// <summary>
    /// Breaks out an <see cref="BelreVo.Interop.CoiAddin.WordEventTrigger"/>
    /// into the appropriate Word event that the caller has registered with us.
    /// </summary>
    /// <param term='trigger'>
    /// Provides context including the Word event and any interesting extra parameters for it.
    /// </param>
    [DispId(1610743830), MethodImpl(MethodImplOptions.InternalCall)]
    void WordCommandEventTrigger([In, ComAliasName("BelreVo.Interop.CoiAddin.WordEventTrigger")] WordEventTrigger trigger);
    /// <summary>
    /// Returns our Custom Task Pane factory object.
    /// </summary>
    /// <returns>
    /// The custom task pane factory object.
    /// </returns>
    [DispId(1610743831), MethodImpl(MethodImplOptions.InternalCall)]
    [return: MarshalAs(UnmanagedType.IDispatch)]
    object GetCustomTaskPaneFactory();
  }
  #endregion
  #region ICoiDirector Interface
  /// <summary>
  /// Dual interface. Its DispIds continue the 1610743808-based numbering of the later IOfficeAddin
  /// members, rather than starting from small numbers the way the first IOfficeAddin members do.
  /// </summary>
  [ComImport, Guid("D5C826D0-1F4F-44F6-9117-D35A5A032360"), TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
  public interface ICoiDirector
  {
    /// <summary>
    /// Both arguments are marshaled as IDispatch, so the caller must pass objects that expose
    /// IDispatch. pCoiAddin is a separate parameter from pApp.
    /// </summary>
    [DispId(1610743808), MethodImpl(MethodImplOptions.InternalCall)]
    void Connect([In, MarshalAs(UnmanagedType.IDispatch)] object pApp, [In, MarshalAs(UnmanagedType.IDispatch)] object pCoiAddin);
    /// <summary>
    /// Part of the director's lifecycle alongside Connect, OnStartupComplete and PostCrashCleanUp.
    /// The interface itself does not enforce any calling order among them.
    /// </summary>
    [DispId(1610743809), MethodImpl(MethodImplOptions.InternalCall)]
    void Disconnect();
    /// <summary>
    /// Takes no arguments and returns nothing, so the caller gets no signal back from this call.
    /// </summary>
    [DispId(1610743810), MethodImpl(MethodImplOptions.InternalCall)]
    void OnStartupComplete();
    /// <summary>
    /// Takes no arguments. It is a separate entry point from Disconnect, so the two can be called
    /// independently.
    /// </summary>
    [DispId(1610743811), MethodImpl(MethodImplOptions.InternalCall)]
    void PostCrashCleanUp();
  }
  #endregion
}
