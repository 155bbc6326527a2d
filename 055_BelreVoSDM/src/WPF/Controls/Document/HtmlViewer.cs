/*
 * Hosts the WinForms WebBrowser control as a document viewer. It registers itself with the native
 * control as its OLE client site, document host UI handler and command target. The constructor
 * sets the look. AttachInterfaces runs once the native control exists: it takes the control's COM
 * views, creates the DMBHO, hooks the low-level navigation events and then raises
 * BrowserInitialized. The navigation handlers cancel links that DocumentHelper launches and PDF
 * URLs, block new windows, and raise NavigationFinished however a navigation ends. Exec suppresses
 * script error dialogs, and BorderStyle is applied through CreateParams.
 */
using System;
using System.Windows.Forms;
using System.Runtime;
using System.Runtime.InteropServices;
using System.ComponentModel;
using EvtaTra;
using EvtaTra.Utilities;
using BelreVo.SDM.BeldeRix;
using System.Security.Permissions;
using SHDocVw;
using System.Drawing;
using Rect = System.Windows.Int32Rect;
using System.Runtime.InteropServices.ComTypes;
using SDMUtilities.Utilities;
using BelreVo.SDM.WPF.Events;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.Lib.Models;
using SDMUtilities.Models;

namespace BelreVo.SDM.WPF.Controls.Document
{
    public partial class HtmlViewer : System.Windows.Forms.WebBrowser, IOleClientSite, IDocHostUIHandler, IOleCommandTarget
    {
        /// <summary>
        /// Backs the BorderStyle property and is read by CreateParams each time the window handle
        /// is rebuilt.
        /// </summary>
        private BorderStyle _borderStyle;
        /// <summary>
        /// Stays null until InitializeBho runs from AttachInterfaces.
        /// </summary>
        public DMBHO Bho;
        /// <summary>
        /// Each of these COM views comes from an "as" cast in AttachInterfaces, so each is null
        /// when the native control does not expose that interface.
        /// </summary>
        private DWebBrowserEvents2_Event _dwb2;
        private IWebBrowser2 _iwb;
        private IOleObject _lwbOleObject;
        private WebBrowser_V1 _wbv1;

        /// <summary>
        ///     Event indicating that the browser has been setup and
        ///     is able to receive calls.
        /// </summary>
        public event EventHandler BrowserInitialized;

        /// <summary>
        /// Event raised when user double-clicks on an HTML document
        /// </summary>
        public event GenericEventHandler<HtmlDocumentDoubleClickEventArgs> DocumentDoubleClicked;

        /// <summary>
        /// Event raised when the browser requests a new window for a URL other than about:blank.
        /// </summary>
        public event GenericEventHandler<HtmlViewer, string> NewWindowRequested;

        /// <summary>
        ///     Event raised when a navigation to a PDF document has been intercepted
        /// </summary>
        public event GenericEventHandler<HtmlViewer, string> NavigatingToPdfDoc;

        /// <summary>
        /// Event raised when any navigation has been completed in the browser.
        /// </summary>
        public event EventHandler NavigationFinished;

        /// <summary>
        /// Event raised when all the Html document and all of its internal frames have finished loading
        /// </summary>
        /// <remarks>Faster than waiting for the WebBrowser to raise the DocumentCompleted event</remarks>
        public event EventHandler DocumentLoadingCompleted;

        /// <summary>
        /// Event raised when the browser control is unable to obtain the underlying Interop.HTMLDocument object
        /// </summary>
        public event EventHandler FailedToObtainUnderlyingDocument;


        #region Initialization

        /// <summary>
        /// The UI state is set before the COM setup. At construction ActiveXInstance may not exist
        /// yet, so the COM setup may do nothing here.
        /// </summary>
        public HtmlViewer()
        {
            InitializeUiState();
            // The client site is set up after the UI state, and again once the ActiveX instance is
            // attached.
            InitializeComInterface();
        }

        /// <summary>
        /// Makes the browser fill its parent without offset or margin and turns off IE's own
        /// right-click menu.
        /// </summary>
        private void InitializeUiState()
        {
            Dock = DockStyle.Fill;
            Location = new Point(0, 0);
            Margin = new Padding(0);

            IsWebBrowserContextMenuEnabled = false;
            // Assigning through the property, rather than the field, recreates the handle so that
            // CreateParams picks up the style.
            BorderStyle = BorderStyle.None;
        }

        /// <summary>
        /// May be called more than once, and each call re-registers this object as the client site.
        /// When ActiveXInstance is null or not an IOleObject, nothing happens.
        /// </summary>
        private void InitializeComInterface()
        {
            // Interface to handle any IOleObject control
            _lwbOleObject = ActiveXInstance as IOleObject;
            if (_lwbOleObject != null)
            {
                // Make WebBrowser a Client with this interface, we don't have UI for it
                _lwbOleObject.SetClientSite(this);
                // The arguments are the container application name and the container object name;
                // the object name is left empty.
                _lwbOleObject.SetHostNames("HtmlBrowserControl", string.Empty);
            }
        }

        /// <summary>
        /// The order matters. The base call attaches the native object first, and the client site
        /// is registered once the instance exists. InitializeBho needs _iwb, the event hooks need
        /// _wbv1 and _dwb2, and BrowserInitialized is raised last so that subscribers get a fully
        /// wired browser.
        /// </summary>
        protected override void AttachInterfaces(object nativeActiveXObject)
        {
            base.AttachInterfaces(nativeActiveXObject);
            InitializeComInterface();

            _iwb = nativeActiveXObject as IWebBrowser2;
            _wbv1 = nativeActiveXObject as WebBrowser_V1;
            // Unlike the two lines above, this view is taken from ActiveXInstance rather than from
            // the argument.
            _dwb2 = ActiveXInstance as DWebBrowserEvents2_Event;

            InitializeBho();
            InitializeLowLevelBrowserEvents();
            OnBrowserInitialized();
        }

        /// <summary>
        /// Each call replaces Bho with a new instance. It depends on _iwb already being set by
        /// AttachInterfaces. Reading Handle creates the window handle if it does not exist yet.
        /// </summary>
        public void InitializeBho()
        {
            Bho = new DMBHO();
            Bho.Init(_iwb, (int)Handle);
            Bho.SourceApp = SdmSourceApp.AlvatecLogic;
            Bho.ToggleXlinkOnOff();
        }

        /// <summary>
        /// Raises NavigationFinished when a navigation has ended, whether completed, failed or aborted.
        /// </summary>
        private void OnNavigationFinished()
        {
            // Subscribers receive null rather than EventArgs.Empty as the event arguments.
            if (NavigationFinished != null)
            {
                NavigationFinished(this, null);
            }
        }

        /// <summary>
        /// Public, so that code outside the control can also raise the PDF interception event.
        /// </summary>
        public void OnNavigatingToPdfDoc(string parameter)
        {
            NavigatingToPdfDoc?.Invoke(this, parameter);
        }

        private void OnBrowserInitialized()
        {
            if (BrowserInitialized != null)
            {
                BrowserInitialized(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// A title change fires while a page loads, so this is an early point to strip the body
        /// border. Document and Body can still be null, and then nothing is styled.
        /// </summary>
        protected override void OnDocumentTitleChanged(EventArgs e)
        {
            base.OnDocumentTitleChanged(e);

            // Check this before browser has initialized
            if (Document != null && Document.Body != null)
            {
                Document.Body.SetStyle("border", "0");
            }
        }      

        /// <summary>
        /// A null Document ends the handling after FailedToObtainUnderlyingDocument is raised, so
        /// no double-click hook is attached.
        /// </summary>
        private void OnDocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // When would this prop be null? Don't know but should catch it.
            if (Document == null)
            {
                Logger.LogDebug("Failed to obtain underlying document after document completedevent fired. Notifying VM to retry with PDF viewer.");
                if (FailedToObtainUnderlyingDocument != null)
                {
                    FailedToObtainUnderlyingDocument(this, null);
                }
                return;
            }

            // The handler is detached before it is attached so that repeated completions leave
            // exactly one double-click subscription on the document.
            if (Document != null && Document.Body != null)
            {
                Document.DetachEventHandler("ondblclick", OnDocumentDoubleClicked);
                DocumentLoadingCompleted?.Invoke(this, null);
                Document.AttachEventHandler("ondblclick", OnDocumentDoubleClicked);
            }
        }

        private void OnDocumentDoubleClicked(object sender, EventArgs eventArgs)
        {
            if (DocumentDoubleClicked != null)
            {
                DocumentDoubleClicked(new HtmlDocumentDoubleClickEventArgs());
            }
        }

        #endregion
        
        #region Low-level Browser Event Handling

        /// <summary>Hooks the browser's own navigation events (absent when the browser offers none).</summary>
        private void InitializeLowLevelBrowserEvents()
        {
            // Each view is hooked only when its cast succeeded. Without _wbv1 there is no PDF
            // interception or new-window blocking, and without _dwb2 errors raise no
            // NavigationFinished.
            if (_wbv1 != null)
            {
                _wbv1.BeforeNavigate += Wbv1OnBeforeNavigate;
                _wbv1.NewWindow += Wbv1OnNewWindow;
                _wbv1.NavigateComplete += Wbv1OnNavigateComplete;
            }

            if (_dwb2 != null)
            {
                _dwb2.NavigateError += Dwb2OnNavigateError;
            }
        }

        /// <summary>
        /// Checks run in a fixed order: launchable links, then form posts, then the PDF test. A
        /// link whose launch fails falls through to the later checks. For example, a plain GET to a
        /// URL that GetDocTypeFromUrl classes as Pdf is cancelled, then NavigationFinished and
        /// NavigatingToPdfDoc are raised in that order.
        /// </summary>
        private void Wbv1OnBeforeNavigate(string url, int flags, string targetFrameName, ref object postData,
            string headers, ref bool cancel)
        {
            Logger.LogDebug($"HtmlViewer will start navigate to URL: {url}");

            if (DocumentHelper.IsSyvarelLink(url))
            {
                Logger.LogInfo("Caught SYVAREL navigation attempt.");
                var launched = DocumentHelper.LaunchSyvarelLink(url);
                if (launched)
                {
                    // The link was handled outside the browser, so the browser must not also
                    // navigate to it.
                    cancel = true;
                    return;
                }
            }

            // Case: submitting a page (user has posted a form)
            if (postData != null)
            {
                // A form post returns before the PDF test, so posted navigations are never
                // cancelled here.
                Logger.LogDebug("PostData is not null. Skipping content type check to prevent changing server state.");
                return;
            }

            if (DocumentHelper.GetDocTypeFromUrl(url) == SDMUtilities.Models.DocumentType.Pdf)
            {
                Logger.LogInfo("Detected the new url is a PDF url. Aborting the navigation and raising NavigatingToPdfDoc event.");
                cancel = true;
                // A cancelled navigation never reaches NavigateComplete, so the finish event is
                // raised here to end any pending wait before the PDF handoff.
                OnNavigationFinished();
                OnNavigatingToPdfDoc(url);
            }
        }

        /// <summary>
        /// Every navigation error counts as finished. The cancel flag is left untouched.
        /// </summary>
        private void Dwb2OnNavigateError(object pDisp, ref object url, ref object frame, ref object statusCode,
            ref bool cancel)
        {
           OnNavigationFinished();
        }

        /// <summary>
        /// Every new-window request is marked processed, so the browser opens no window of its own.
        /// NavigationFinished is raised even for about:blank.
        /// </summary>
        private void Wbv1OnNewWindow(string url, int flags, string targetFrameName, ref object postData, string headers,
            ref bool processed)
        {
            // Abort new window by setting the "processed" arg to true
            OnNavigationFinished();
            processed = true;
            // IE.NET on Vista doesn't behave correctly. Calling the window.open in js, causes url to become "about:blank" which is handled here.
            if (url.ToLower() == "about:blank")
            {
                return;
            }
            // Hands the URL to the host, which decides how to show it.
            if (NewWindowRequested != null)
            {
                NewWindowRequested(this, url);
            }
        }

        private void Wbv1OnNavigateComplete(string url)
        {
            OnNavigationFinished();
        }

        protected override void OnLostFocus(EventArgs e)
        {
            base.OnLostFocus(e);
            // Focus changes are only logged when focus debugging is switched on.
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging)
            {
                Logger.LogDebug("HtmlViewer lost focus");
            }
        }

        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging)
            {
                Logger.LogDebug("HtmlViewer got focus.");
            }
        }

        #endregion

        #region IDocHostUIHandler Implementations

        /// <summary>
        /// Returning 0 (S_OK) tells the browser that the host has shown its own menu, so no context
        /// menu appears.
        /// </summary>
        int IDocHostUIHandler.ShowContextMenu(uint dwId, ref TagPoint pt, object pcmdtReserved, object pdispReserved)
        {
            return 0;
        }

        int IDocHostUIHandler.GetHostInfo(ref Dochostuiinfo info)
        {
            // Fills in the structure size but still returns the Constants.EINOTIMPL value.
            info.cbSize = (uint)Marshal.SizeOf(info);
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.ShowUI(int dwId, IOleInPlaceActiveObject activeObject, IOleCommandTarget commandTarget,
            IOleInPlaceFrame frame, IOleInPlaceUIWindow doc)
        {
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.HideUI()
        {
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.UpdateUI()
        {
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.EnableModeless(bool fEnable)
        {
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.OnDocWindowActivate(bool fActivate)
        {
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.OnFrameWindowActivate(bool fActivate)
        {
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.ResizeBorder(ref TagRect rect, IOleInPlaceUIWindow doc, bool fFrameWindow)
        {
            return (int)Constants.EINOTIMPL;
        }

        /// <summary>
        /// Returning 1 (S_FALSE) leaves key handling to the browser.
        /// </summary>
        int IDocHostUIHandler.TranslateAccelerator(ref TagMsg msg, ref Guid group, uint nCmdId)
        {
            return 1;
        }

        int IDocHostUIHandler.GetOptionKeyPath(out string pbstrKey, uint dw)
        {
            pbstrKey = null;
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.GetExternal(out object ppDispatch)
        {
            ppDispatch = null;
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.TranslateUrl(uint dwTranslate, string strUrlIn, out string pstrUrlOut)
        {
            pstrUrlOut = null;
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.FilterDataObject(System.Runtime.InteropServices.ComTypes.IDataObject pDo, out System.Runtime.InteropServices.ComTypes.IDataObject ppDoRet)
        {
            ppDoRet = null;
            return (int)Constants.EINOTIMPL;
        }

        int IDocHostUIHandler.GetDropTarget([In] [MarshalAs(UnmanagedType.Interface)] BelreVo.SDM.Lib.Models.IDropTarget pDropTarget,
            [MarshalAs(UnmanagedType.Interface)] out BelreVo.SDM.Lib.Models.IDropTarget ppDropTarget)
        {
            ppDropTarget = null;
            return (int)Constants.EINOTIMPL;
        }

        #endregion

        #region IOleClientSite Implementations

        int IOleClientSite.SaveObject()
        {
            return (int)Constants.EINOTIMPL;
        }

        int IOleClientSite.GetMoniker(uint dwAssign, uint dwWhichMoniker, out IMoniker ppmk)
        {
            ppmk = null;
            return (int)Constants.EINOTIMPL;
        }

        /// <summary>
        /// Reports success even though the cast yields null when this object does not implement
        /// IOleContainer.
        /// </summary>
        int IOleClientSite.GetContainer(out IOleContainer ppContainer)
        {
            ppContainer = this as IOleContainer;
            return (int)Constants.SOK;
        }

        int IOleClientSite.ShowObject()
        {
            return (int)Constants.EINOTIMPL;
        }

        int IOleClientSite.OnShowWindow(bool fShow)
        {
            return (int)Constants.EINOTIMPL;
        }

        int IOleClientSite.RequestNewObjectLayout()
        {
            return (int)Constants.EINOTIMPL;
        }      

        #endregion

        #region IOleCommandTarget Implementations

        /// <summary>
        /// Marks every queried command as not supported, whatever the group.
        /// </summary>
        int IOleCommandTarget.QueryStatus(IntPtr pguidCmdGroup, uint cCmds, ref TagOlecmd prgCmds, IntPtr pCmdText)
        {
            return (int)(uint)OLEConstants.OLECMDERR_E_NOTSUPPORTED;
        }

        /// <summary>
        /// Only the doc-host command group is accepted. Within it, only the script-error command
        /// returns success; other commands there are reported as not supported, and every other
        /// group as unknown.
        /// </summary>
        int IOleCommandTarget.Exec(IntPtr pguidCmdGroup, uint nCmdId, uint nCmdexecopt, IntPtr pvaIn, IntPtr pvaOut)
        {
            var retVal = (int)Constants.SOK;

            // A zero pointer means no group was passed, so nothing is read from it.
            if (pguidCmdGroup == IntPtr.Zero || Type.GetTypeCode(pguidCmdGroup.GetType()) == TypeCode.Empty)
            {
                return (int)OLEConstants.OLECMDERR_E_UNKNOWNGROUP;
            }

            try
            {
                // Copies the GUID the native side points to; this copy can throw, and the catch
                // below handles that.
                var cmdGroup = (Guid)Marshal.PtrToStructure(pguidCmdGroup, typeof(Guid));
                if (cmdGroup == Import.ClsidCgidDocHostCommandHandler)
                {
                    if (nCmdId == (uint)OLEConstants.OLECMDID_SHOWSCRIPTERROR)
                    {
                        // Suppress script errors.
                        // If not suppressed explicitly like this, IE .NET will post a
                        // dialog that the script got an error.
                        if (pvaOut != IntPtr.Zero)
                        {
                            // must be true in order to suppress the ole script error message box.
                            Marshal.GetNativeVariantForObject(true, pvaOut);
                        }
                    }
                    else
                    {
                        retVal = (int)OLEConstants.OLECMDERR_E_NOTSUPPORTED;
                    }
                }
                else
                {
                    retVal = (int)OLEConstants.OLECMDERR_E_UNKNOWNGROUP;
                }
            }
            catch (Exception ex)
            {
                // Any failure is reported as an unknown group and logged, so no exception escapes
                // back into native code.
                retVal = (int)OLEConstants.OLECMDERR_E_UNKNOWNGROUP;
                Logger.LogError("Failed to call IOleCommandTarget.Exec", ex);
            }

            return retVal;
        }

        #endregion

        #region Strongly-typed Properties

        /// <summary>
        /// The setter recreates the window so that CreateParams applies the new style, then
        /// repaints.
        /// </summary>
        [Category("Appearance")]
        [Description("The border style")]
        public BorderStyle BorderStyle
        {
            get { return _borderStyle; }
            set
            {
                _borderStyle = value;
                RecreateHandle();
                Invalidate();
            }
        }

        /// <summary>
        /// FixedSingle ORs a bit into Style and Fixed3D ORs one into ExStyle. None, and any other
        /// value, leaves the base parameters unchanged.
        /// </summary>
        protected override CreateParams CreateParams
        {
            get
            {
                var createParams = base.CreateParams;
                switch (_borderStyle)
                {
                    case BorderStyle.FixedSingle:
                        createParams.Style |= 0x00800000;
                        break;
                    case BorderStyle.Fixed3D:
                        createParams.ExStyle |= 0x00020000;
                        break;
                }
                return createParams;
            }
        }

        #endregion
    }
}
