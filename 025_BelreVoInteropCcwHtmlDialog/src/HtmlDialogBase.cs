using System;
using System.Runtime.InteropServices;
using System.Windows.Threading;
using BelreVo.Platform.Dialogs;
using BelreVo.Platform.Presentation.Theming;

namespace BelreVo.Interop.Ccw.HtmlDialog;

/// <summary>
/// BelreVo Common component html dialog wrapper class.
/// </summary>
public class HtmlDialogBase : StandardOleMarshalObject, IHtmlDialog6
{
    #region Members
    /// <summary>
    /// BelreVo.Platform.Dialogs.HtmlDialog member
    /// </summary>
    private BelreVo.Platform.Dialogs.HtmlDialog _dialog;
    
    /// <summary>
    /// Dispatcher on which this object was created.
    /// </summary>
    /// <remarks>
    /// The class is expected to be created as a regular C# object inside HtmlDialog.Show routines.
    /// And we need a Dispatcher to switch threads, when a second coversion is done in such regular object,
    /// and any public API is accessed.
    /// </remarks>

    private readonly Dispatcher _dispatcher;

    /// <summary>
    /// True if InitialWidth property was set, otherwise false.
    /// </summary>
    private bool _isInitialWidthSet;

    /// <summary>
    /// Initial width value.
    /// </summary>
    private double _initialWidth;

    /// <summary>
    /// True if InitialHeight property was set, otherwise false.
    /// </summary>
    private bool _isInitialHeightSet;

    /// <summary>
    /// Initial height value.
    /// </summary>
    private double _initialHeight;

    /// <summary>
    /// True if InitialTop property was set, otherwise false.
    /// </summary>
    private bool _isInitialTopSet;

    /// <summary>
    /// Initial top coordinate.
    /// </summary>
    private int _initialTop;

    /// <summary>
    /// True if InitialLeft property was set, otherwise false.
    /// </summary>
    private bool _isInitialLeftSet;

    /// <summary>
    /// Initial left coordinate.
    /// </summary>
    private int _initialLeft;
    #endregion

    #region Constructors
    /// <summary>
    /// HtmlDialogBase default constructor.
    /// </summary>
    public HtmlDialogBase()
    {
        // Going through the property setters marks width and height as set, so the 600 x 400 size
        // is always passed to the dialog. Top and left are not set here, so the dialog keeps its
        // own placement unless the host assigns them.
        InitialHeight = 400;
        InitialWidth = 600;
        // Captures the creating thread's dispatcher. ShowModal uses it to move calls from other
        // threads onto this thread.
        _dispatcher = Dispatcher.CurrentDispatcher;
    }
    #endregion

    #region Public Properties

    /// <summary>
    /// Gets or sets the URL of the startup page. 
    /// </summary> 
    public string Url { get; set; }

    /// <summary>
    /// Gets or sets the arguments for the Url when the page is loaded into a WebBrowser web control.
    /// </summary>
    public string[] Arguments { get; set; }

    /// <summary>
    /// Gets or sets a handle to the owner (parent/toplevel) window. The default value is null.
    /// </summary>
    public IntPtr Owner { get; set; }

    /// <summary>
    /// Gets and sets the theme name.
    /// </summary>
    public string ThemeName { get; set; }

    /// <summary>
    /// Gets and sets the theme color.
    /// </summary>
    public string ThemeColor { get; set; }

    /// <summary>
    /// Gets the dialog results provided by the non-WebView html dialog core.
    /// </summary> 
    public string[] DialogResults { get; private set; }
    #endregion

    #region Events
    /// <summary>
    /// Event raised when a dialog is closed .
    /// </summary>
    public event ClosedDelegate Closed;
    #endregion
    
    #region Private Methods
    /// <summary>
    /// Initializes the dialog object to a specific state.
    /// </summary>
    /// <remarks>This method is called in each public call, since a method cannot be invoked twice.</remarks>
    private void InitializeDialog()
    {
        // dialog is created for each call.  So make sure the dialog event has been removed before creating a new one.
        if (_dialog != null)
        {
            // Unhooks the previous dialog before the field is replaced. Otherwise a still-open
            // modeless dialog's close would run the handler, which reads and disposes whatever
            // _dialog points to by then: the newer dialog.
            _dialog.Closed -= _dialog_Closed;
        }

        // A fresh dialog is built on every show call. Property changes made after a show call do
        // not reach a window that is already open.
        _dialog = new BelreVo.Platform.Dialogs.HtmlDialog
        {
            Owner = Owner,
            Argument = Argument,
            Arguments = Arguments,
            FallbackHtml = FallbackHtml,
            StartHidden = StartHidden,
            Service = Service,
            JsonConfig = JsonConfig,
            Url = Url,
            Html = Html,
            Theme = ThemeInfo.GetKnownTheme(ThemeName, ThemeColor)
        };

        // Only values the host assigned are forwarded. Unset ones keep HtmlDialog's own defaults.
        if (_isInitialHeightSet)
        {
            _dialog.InitialHeight = InitialHeight;
        }

        if (_isInitialWidthSet)
        {
            _dialog.InitialWidth = InitialWidth;
        }

        // A position of 0 is still forwarded once assigned, because the flag, not the value,
        // decides.
        if( _isInitialTopSet )
        {
            _dialog.InitialTop = InitialTop;
        }
        
        if( _isInitialLeftSet )
        {
            _dialog.InitialLeft = InitialLeft;
        }
        // Subscribes only after the dialog is fully configured.
        _dialog.Closed += _dialog_Closed;
    }

    /// <summary>
    /// Event is called upon a dialog unload.
    /// </summary>
    private void _dialog_Closed(object sender, EventArgs e)
    {
        try
        {
            // Results are copied before the dialog is disposed in the finally block. This lets a
            // Closed handler read DialogResult and DialogResults from this object.
            DialogResult = _dialog.DialogResult;
            DialogResults = _dialog.DialogResults;
            RaiseClosedEvent();
        }
        finally
        {
            // Runs even if a host handler throws, so the dialog is always unhooked, disposed and
            // cleared once it closes.
            _dialog.Closed -= _dialog_Closed;
            _dialog.Dispose();
            // After a close, _dialog is null until the next show call.
            _dialog = null;
        }
    }

    /// <summary>
    /// Raises the Closed event; intended for internal use within the class as a way of guaranteeing the
    /// same event is raised from all paths that should raise it.
    /// </summary>
    private void RaiseClosedEvent()
    {
        // Nothing is raised when no host has subscribed.
        if (Closed != null)
        {
            // The cast matches ClosedDelegate's IHtmlDialog parameter.
            Closed((IHtmlDialog)this);
        }
    }

    /// <summary>
    /// A helper delegate to invoke some actions on the main thread.
    /// </summary>
    private delegate void ActionOnMainThread();
    #endregion

    /// <summary>
    /// Displays a web browser html content non-modal dialog window asynchronously.
    /// </summary>
    public void Show()
    {
        InitializeDialog();
        // Returns at once. Results become available only when Closed fires.
        _dialog.Show();
    }

    /// <summary>
    /// Displays modal web html content in to a web browser dialog.
    /// </summary>
    public void ShowModal()
    {
        // Only the modal WPF path switches threads. Show, ShowWinForm and ShowModalWinForm run on
        // the caller's thread.
        if (_dispatcher.CheckAccess())
        {
            InitializeDialog();
            _dialog.ShowModal();
        }
        else
        {
            // Invoke is synchronous and re-enters ShowModal on the dispatcher thread. The calling
            // thread blocks until the modal dialog returns.
            _dispatcher.Invoke(new ActionOnMainThread(ShowModal));
        }
    } 

    /// <summary>
    /// Gets or sets the width of the dialog in pixels.
    /// </summary> 
    public double InitialWidth
    {
        get => _initialWidth;
        set
        {
            // The flag is set on any assignment, whatever the value, and is never reset.
            _isInitialWidthSet = true;
            _initialWidth = value;
        }
    }

    /// <summary>
    /// Gets or sets the height of the dialog in pixels.
    /// </summary> 
    public double InitialHeight
    {
        get => _initialHeight;
        set
        {
            _isInitialHeightSet = true;
            _initialHeight = value;
        }
    }

    /// <summary>
    /// Gets or sets the fallback html to show in the html control if loading the URL fails.
    /// </summary> 
    public string FallbackHtml { get; set; }

    /// <summary>
    /// When true, causes the dialog to be created and immediately hidden
    /// </summary>
    public bool StartHidden { get; set; }

    /// <summary>
    /// A monikor string for a service to load into the service host.
    /// </summary>
    public string Service { get; set; }

    /// <summary>
    /// A html to be load into the html content control. It will be converted to data url.
    /// </summary>
    public string Html { get; set; }

    /// <summary>
    /// Gets or sets the top position of the dialog in pixels.
    /// </summary>
    public int InitialTop
    {
        get => _initialTop;
        set
        {
            _isInitialTopSet = true;
            _initialTop = value;
        }
    }

    /// <summary>
    /// Gets or sets the left position of the dialog in pixels.
    /// </summary>
    public int InitialLeft
    {
        get => _initialLeft;
        set
        {
            _isInitialLeftSet = true;
            _initialLeft = value;
        }
    }

    /// <summary>
    /// Sets a single string argument. Can be used as a string instead of an array
    /// when code creating the dialog is unable to implment an array.
    /// </summary>
    public string Argument { get; set; }

    /// <summary>
    /// Gets the dialog result as a JSON string provided by the Windows Forms CEF dialog core.
    /// </summary> 
    public string DialogResult { get; set; }

    /// <summary>
    /// Gets and sets a unique identifier for a dialog config provided by the Windows Forms CEF dialog core.
    /// </summary> 
    public string JsonConfig { get; set; }

    /// <summary>
    /// Displays the WinForms hosted CEF dialog window asynchronously.
    /// </summary>
    public void ShowWinForm()
    {
        InitializeDialog();
        // Returns at once, like Show. Results arrive through Closed.
        _dialog.ShowWinForm();
    }

    /// <summary>
    /// Displays a modal WinForms hosted CEF dialog window.
    /// </summary>
    public void ShowModalWinForm()
    {
        InitializeDialog();
        // Blocks until the dialog closes. Unlike ShowModal, it is not marshalled to the creating
        // thread.
        _dialog.ShowModalWinForm();
    }
}
