using System;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.Ccw.HtmlDialog;

/// <summary>
/// ATL COM Wrapper interface.
/// </summary>
[ComVisible(true)]
[Guid("658A1F47-BFB1-46FA-AF37-D3CEF3A69BE2")]
[InterfaceType(ComInterfaceType.InterfaceIsDual)]
public interface IHtmlDialog
{
    /// <summary>
    /// Gets or sets the URL of the startup page. 
    /// </summary> 
    [DispId(1)] 
    string Url { get; set; }

    /// <summary>
    /// Gets or sets the arguments for the Url when the page is loaded into a WebBrowser web control.
    /// </summary> 
    [DispId(2)]
    string[] Arguments { get; set; }

    /// <summary>
    /// Gets or sets a handle to the owner (parent/toplevel) window. The default value is null.
    /// </summary> 
    [DispId(3)]
    IntPtr Owner { get; set; } 

    /// <summary> Gets the dialog results provided by the non-WebView html dialog core.
    /// </summary> 
    [DispId(4)]
    string[] DialogResults { get; }

    /// <summary>
    /// Displays a web browser html content non-modal dialog window asynchronously.
    /// </summary> 
    [DispId(5)]
    void Show();

    /// <summary>
    /// Displays modal web html content in to a web browser dialog.
    /// </summary> 
    [DispId(6)]
    void ShowModal();

    /// <summary>
    /// Event raised when a dialog is closed .
    /// </summary> 
    [DispId(7)]
    event ClosedDelegate Closed;

    /// <summary>
    /// Gets and sets the theme name.
    /// </summary> 
    [DispId(8)]
    string ThemeName { get; set; }

    /// <summary>
    /// Gets and sets the theme color.
    /// </summary> 
    [DispId(9)] 
    string ThemeColor { get; set; }
}

/// <summary>
/// ATL COM Wrapper interface.
/// </summary>
[ComVisible(true)]
[Guid("C36E3C9B-D693-4C36-B938-9EA78025FA47")]
[InterfaceType(ComInterfaceType.InterfaceIsDual)]
public interface IHtmlDialog2 : IHtmlDialog
{
    /// <summary>
    /// Gets or sets the width of the dialog in pixels.
    /// </summary> 
    [DispId(10)]
    double InitialWidth { get; set; }

    /// <summary>
    /// Gets or sets the height of the dialog in pixels.
    /// </summary> 
    [DispId(11)]
    double InitialHeight { get; set; }
}

/// <summary>
/// ATL COM Wrapper interface.
/// </summary>
[ComVisible(true)]
[Guid("B8B8E87F-34CA-4D02-A645-1A8548B6F3B0")]
[InterfaceType(ComInterfaceType.InterfaceIsDual)]
public interface IHtmlDialog3 : IHtmlDialog2
{ 
    /// <summary>
    /// Gets or sets the fallback html to show in the html control if loading the URL fails.
    /// </summary> 
    [DispId(12)]
    string FallbackHtml { get; set; }

    /// <summary>
    /// When true, causes the dialog to be created and immediately hidden
    /// </summary>
    [DispId(14)]
    bool StartHidden { get; set; }
}

/// <summary>
/// ATL COM Wrapper interface.
/// </summary>
[ComVisible(true)]
[Guid("C7E48FFC-EEDB-4DF7-B4B5-83BCDD0C8239")]
[InterfaceType(ComInterfaceType.InterfaceIsDual)]
public interface IHtmlDialog4 : IHtmlDialog3
{
    /// <summary>
    /// A monikor string for a service to load into the service host.
    /// </summary>
    [DispId(15)]
    string Service { get; set; }

    /// <summary>
    /// A html to be load into the html content control. It will be converted to data url.
    /// </summary>
    [DispId(16)]
    string Html { get; set; }

    /// <summary>
    /// Gets or sets the top position of the dialog in pixels.
    /// </summary>
    [DispId(17)]
    int InitialTop { get; set; }

    /// <summary>
    /// Gets or sets the left position of the dialog in pixels.
    /// </summary>
    [DispId(18)]
    int InitialLeft { get; set; }
}

/// <summary>
/// ATL COM Wrapper interface.
/// </summary>
[ComVisible(true)]
[Guid("A2FC7EB2-A77D-49C4-8F18-A9783A82DC75")]
[InterfaceType(ComInterfaceType.InterfaceIsDual)]
public interface IHtmlDialog5 : IHtmlDialog4
{ 
    /// <summary>
    /// Sets a single string argument. Can be used as a string instead of an array
    /// when code creating the dialog is unable to implment an array.
    /// </summary>
    [DispId(19)]
    string Argument { get; set; }

    /// <summary>
    /// Gets the dialog result as a JSON string provided by the Windows Forms CEF dialog core.
    /// </summary> 
    [DispId(20)]
    string DialogResult { get;}

    /// <summary>
    /// Gets and sets a unique identifier for a dialog config provided by the Windows Forms CEF dialog core.
    /// </summary> 
    [DispId(21)]
    string JsonConfig { get; set; }
}

/// <summary>
/// ATL COM Wrapper interface.
/// </summary>
[ComVisible(true)]
[Guid("294A6C64-8E75-4B24-BF43-BB7BA810C31F")]
[InterfaceType(ComInterfaceType.InterfaceIsDual)]
public interface IHtmlDialog6 : IHtmlDialog5
{
    /// <summary>
    /// Displays the WinForms hosted CEF dialog window asynchronously.
    /// </summary>
    [DispId(22)]
    void ShowWinForm();

    /// <summary>
    /// Displays a modal WinForms hosted CEF dialog window.
    /// </summary>
    [DispId(23)]
    void ShowModalWinForm();
}

/// <summary>
/// COM event interface.
/// </summary>
[ComVisible(true)]
[Guid("20F9BBC6-D75B-49C6-B61A-6937A7064834")]
[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
public interface IHtmlDialogEvents
{
    /// <summary>
    /// This event is raised when a dialog is dismissed.
    /// </summary>
    /// <param name="sender">The object raising the event.</param>
    [DispId(1)]
    void Closed(IHtmlDialog sender);
}
