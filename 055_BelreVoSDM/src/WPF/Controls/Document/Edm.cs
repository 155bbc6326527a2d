namespace BelreVo.SDM.WPF.Controls.Document {
    public abstract class DocumentViewer : System.Windows.Forms.Integration.WindowsFormsHost {
        private const string DefaultTitle = "Untitled";
        /// <summary>
        /// This will tell us if the inner window forms control has focus.
        /// 
        /// The issue with <see cref="GotFocus"/>/<see cref="LostFocus"/> events
        /// are that they are raised if the windows forms control has focus, but lost
        /// if the focus goes to the outer <see cref="UserControl"/> such as the
        /// copy and paste button. That is, if there's no focusable element in the
        /// <see cref="UserControl"/> itself.
        /// </summary>
        public abstract bool DoesInnerControlHasFocus { get; }
        /// <summary>
        /// Provided event to attempt to focus on the inner control
        /// </summary>
        public abstract void FocusOnInnerControl();
        /// <summary>
        /// Initializes the viewer. The <see cref="ShouldCreateViewerControlAsync"/> property determines
        /// whether this will be created synchronously or asynchronously. Creating it asynchronously
        /// can fix crash seen in PDF documents.
        /// </summary>
        protected abstract void InitializeViewer();
        /// <summary>
        /// Overrideable value determines whether the viewer is asynchronously created when instantiated.
        /// Defaults to true for all of the viewers.
        /// </summary>
        protected virtual bool ShouldCreateViewerControlAsync => true;
        public string FilePath => string.Empty;
        public BelreVo.SDM.WPF.ViewModels.Document.DocumentViewModel Document { get; protected set; }
        public delegate void DocumentChangedHandler(BelreVo.SDM.Lib.Models.LinkDocumentType type, System.Uri url, string title);
        public event DocumentChangedHandler DocumentChanged;
        protected virtual void OnDocumentChanged(BelreVo.SDM.Lib.Models.LinkDocumentType type, System.Uri url, string title = null) {
            DocumentChanged?.Invoke(type, url, title);
        }
        public event System.EventHandler DocumentLoadingFinished;
        protected void OnDocumentLoadingFinished() {
            DocumentLoadingFinished?.Invoke(this, System.EventArgs.Empty);
        }
        protected DocumentViewer(BelreVo.SDM.WPF.ViewModels.Document.DocumentViewModel document) {
            Document = document;
            DataContext = document;
            InitializeContextMenuBinding();
            InitializeUiState();
        }
        public bool HasFocus() {
            return IsFocused || DoesInnerControlHasFocus;
        }
        public virtual void Navigate(string url, bool shouldOpenNewWindow = true) { }
        public virtual string GetDocumentTitle() {
            try {
                if (Document == null) {
                    return "No Document";
                }
                var uri = new System.Uri(Document.DocumentDefinition.Url);
                if (uri.IsFile) {
                    return new System.IO.FileInfo(uri.LocalPath).Name;
                }
                var lastSegment = System.Linq.Enumerable.Last(uri.Segments);
                return lastSegment.Equals("/") ? uri.Host : lastSegment;
            } catch (System.Exception ex) {
                EvtaTra.Utilities.Logger.LogDebug("Failed to fetch document title.", ex, 3);
                return DefaultTitle;
            }
        }
        public void Focus() {
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging) {
                EvtaTra.Utilities.Logger.LogDebug("DocumentView.Focus is being called.", null, 3);
            }
            base.Focus();
            FocusOnInnerControl();
        }
        protected void InitializeUiState() {
            Margin = new System.Windows.Thickness(0);
            HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
            VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
            Width = double.NaN;
            Height = double.NaN;
            if (ShouldCreateViewerControlAsync) {
                InitializeViewerAsync();
            } else {
                InitializeViewer();
            }
        }
        private void InitializeViewerAsync() {
            SDMUtilities.Utilities.AppEnvironment.BeginInvokeOnMainDispatcher(new System.Action(InitializeViewer), System.Windows.Threading.DispatcherPriority.Background);
        }
        private void InitializeContextMenuBinding() {
            if (Document.ContextMenuViewModel == null) {
                return;
            }
            ContextMenu = new System.Windows.Controls.ContextMenu();
            var binding = new System.Windows.Data.Binding {
                Source = Document.ContextMenuViewModel,
                Mode = System.Windows.Data.BindingMode.OneWay
            };
            ContextMenu.SetBinding(System.Windows.Controls.ItemsControl.ItemsSourceProperty, binding);
            var itemStyle = System.Windows.Application.Current.TryFindResource("ContextMenuItemContainer_DocumentViewer") as System.Windows.Style;
            ContextMenu.ItemContainerStyle = itemStyle;
            Document.ContextMenuViewModel.IsOpenChanged += ContextMenuViewModelOnIsOpenChanged;
        }
        private void ContextMenuViewModelOnIsOpenChanged(BelreVo.SDM.WPF.ViewModels.ContextMenu.ContextMenuViewModel sender, bool parameter) {
            ContextMenu.PlacementTarget = this;
            ContextMenu.IsOpen = parameter;
        }
        protected override void OnPreviewGotKeyboardFocus(System.Windows.Input.KeyboardFocusChangedEventArgs e) {
            base.OnPreviewGotKeyboardFocus(e);
            var oldFocus = e.OldFocus;
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging) {
                EvtaTra.Utilities.Logger.LogDebug("Last control had focus before document viewer got focus: " + (oldFocus == null ? "NULL" : oldFocus.ToString()), null, 3);
            }
            var mainWindow = BelreVo.SDM.WPF.Utilities.SdmVisualTreeHelper.TryFindParent<SdmMainWindow>(this);
            if (mainWindow != null && e.OldFocus != null) {
                mainWindow.RecordLastControlHadFocus(e.OldFocus);
            }
        }
        protected override void OnPreviewLostKeyboardFocus(System.Windows.Input.KeyboardFocusChangedEventArgs e) {
            base.OnPreviewLostKeyboardFocus(e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging) {
                EvtaTra.Utilities.Logger.LogDebug("DocumentViewer lost focus", null, 3);
            }
        }
        protected override void OnGotFocus(System.Windows.RoutedEventArgs e) {
            base.OnGotFocus(e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging) {
                EvtaTra.Utilities.Logger.LogDebug("DocumentViewer got focus", null, 3);
            }
        }
        protected override void OnLostFocus(System.Windows.RoutedEventArgs e) {
            base.OnLostFocus(e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging) {
                EvtaTra.Utilities.Logger.LogDebug("DocumentViewer lost focus", null, 3);
            }
        }
        protected string EscapeDocNameParameter(string originalPath) {
            try {
                if (!originalPath.Contains("&fdsdocname=")) {
                    return originalPath;
                }
                var parts = originalPath.Split('&');
                for (int i = 0; i < parts.Length; i++) {
                    if (parts[i].Contains("fdsdocname=")) {
                        parts[i] = EscapeIfUnescaped(parts[i]);
                    }
                }
                return string.Join("&", parts);
            } catch (System.Exception ex) {
                EvtaTra.Utilities.Logger.LogDebug("Error in escaping a parameter", ex, 3);
                return originalPath;
            }
        }
        private string EscapeIfUnescaped(string value) {
            if (value != System.Uri.UnescapeDataString(value)) {
                return value;
            }
            return System.Uri.EscapeUriString(value);
        }
    }
    public class HtmlDocumentViewer : BelreVo.SDM.WPF.Controls.Document.DocumentViewer {
        public HtmlDocumentViewer(BelreVo.SDM.WPF.ViewModels.Document.DocumentViewModel document) : base(document) { }
        protected override void InitializeViewer() {
            Browser = new HtmlViewer();
            Child = Browser;
            BridgeBrowserControlEvents();
            Document.BindToDocumentViewer(this);
            Navigate(Document.DocumentDefinition.Url, false);
        }
        private void BridgeBrowserControlEvents() {
            Browser.DocumentTitleChanged += BrowserOnDocumentTitleChanged;
            Browser.DocumentLoadingCompleted += BrowserOnDocumentCompleted;
        }
        private void BridgeDocumentEvents() {
            if (UnderlyingDocument == null) {
                EvtaTra.Utilities.Logger.LogError(string.Format("Failed to obtain underlying document when trying to bridge events. This usually indicates that this document viewer is used for loading wrong document type. Document Type: [{0}] | Document Url: [{1}]", Document.GetType().Name, Document.DocumentDefinition.Url), null);
                return;
            }
            UnderlyingDocument.MouseDown += DocumentMouseDown;
            UnderlyingDocument.MouseMove += DocumentMouseMove;
            UnderlyingDocument.MouseUp += DocumentMouseUp;
            UnderlyingDocument.Click += DocumentMouseClick;
            Browser.DocumentDoubleClicked -= BrowserOnDocumentDoubleClicked;
            Browser.DocumentDoubleClicked += BrowserOnDocumentDoubleClicked;
            if (UnderlyingDocument.Body != null) {
                UnderlyingDocument.Body.KeyDown += DocumentKeyDown;
            }
        }
        private void BrowserOnDocumentDoubleClicked(BelreVo.SDM.WPF.Events.HtmlDocumentDoubleClickEventArgs eventArgs) {
            DocumentDoubleClick?.Invoke(eventArgs);
        }
        private void BrowserOnDocumentTitleChanged(object sender, System.EventArgs eventArgs) {
            if (Browser.ReadyState == System.Windows.Forms.WebBrowserReadyState.Loading) {
                return;
            }
            if (UnderlyingDocument == null) {
                EvtaTra.Utilities.Logger.LogWarning("Failed to obtain underlying document.");
                return;
            }
            OnDocumentChanged(BelreVo.SDM.Lib.Models.LinkDocumentType.Html, Browser.Url, Browser.DocumentTitle);
            OnDocumentLoadingFinished();
        }
        private void BrowserOnDocumentCompleted(object sender, System.EventArgs eventArgs) {
            OnDocumentLoadingFinished();
            BridgeDocumentEvents();
        }
        public event System.Windows.Forms.HtmlElementEventHandler DocumentMouseDown;
        public event System.Windows.Forms.HtmlElementEventHandler DocumentMouseMove;
        public event System.Windows.Forms.HtmlElementEventHandler DocumentMouseClick;
        public event System.Windows.Forms.HtmlElementEventHandler DocumentKeyDown;
        public event System.Windows.Forms.HtmlElementEventHandler DocumentMouseUp;
        public event BelreVo.SDM.WPF.Events.GenericEventHandler<BelreVo.SDM.WPF.Events.HtmlDocumentDoubleClickEventArgs> DocumentDoubleClick;        public BelreVo.SDM.BeldeRix.DMBHO Bho => Browser.Bho;
        /// <summary>
        /// The root <see cref="HtmlViewer"/> this <see cref="HtmlDocumentViewer"/> wraps.
        /// </summary>
        public HtmlViewer Browser { get; private set; }
        private System.Windows.Forms.HtmlDocument UnderlyingDocument => Browser.Document;
        public bool IsInInputMode {
            get {
                if (UnderlyingDocument == null) {
                    return false;
                }
                return UnderlyingDocument.ActiveElement != null
                    && UnderlyingDocument.ActiveElement.TagName.Equals("input", System.StringComparison.OrdinalIgnoreCase);
            }
        }
        public override bool DoesInnerControlHasFocus => Browser.Focused;
        public System.Windows.Forms.HtmlElement GetHtmlElementFromPosition(System.Drawing.Point position) {
            if (UnderlyingDocument == null) {
                EvtaTra.Utilities.Logger.LogWarning("No underlying HTML document was found.");
                return null;
            }
            return UnderlyingDocument.GetElementFromPoint(position);
        }
        /// <summary>
        /// If the <see cref="UnderlyingDocument"/> has a valid non-empty title, we will return that,
        /// otherwise, we will go through the <see cref="DocumentViewer.GetDocumentTitle"/>, which grabs
        /// file name or host name from the URL.
        /// </summary>
        /// <returns></returns>
        public override string GetDocumentTitle() {
            var title = Browser.DocumentTitle;
            if (string.IsNullOrWhiteSpace(title)) {
                return base.GetDocumentTitle();
            }
            return title;
        }
        public override void FocusOnInnerControl() {
            if (!Browser.IsDisposed && UnderlyingDocument != null) {
                UnderlyingDocument.Focus();
            }
        }
        /// <summary>
        /// For WebBrowser, calling Refresh will reload the content from server (instead of cache)
        /// </summary>
        public void RefreshDocument() {
            Browser.Refresh();
        }
        public override void Navigate(string url, bool shouldOpenNewWindow = true) {
            var escapedUrl = EscapeDocNameParameter(url);
            Browser.Navigate(escapedUrl, shouldOpenNewWindow);
        }
        public void ViewSource() {
            using (AppEnvironment.Instance.ShowAsyncProgressBar()) {
                HtmlSourceViewer.ShowSourceForHtmlElement(UnderlyingDocument, GetDocumentTitle());
            }
        }
        public void ShowSaveAsFileDialog() {
            if (SDMUtilities.Utilities.DebugSettings.ShouldUseCustomHtmlSaveAs) {
                var dialog = new System.Windows.Forms.SaveFileDialog {
                    Filter = "html files (*.html)|*.html|htm files (*.htm)|*.htm|All files (*.*)|*.*"
                };
                var fileName = System.IO.Path.GetFileName(Document.DocumentDefinition.Title);
                if (!string.IsNullOrEmpty(fileName)) {
                    if (fileName.EndsWith("html")) {
                        dialog.FilterIndex = 1;
                    } else if (fileName.EndsWith("htm")) {
                        dialog.FilterIndex = 2;
                    }
                    dialog.FileName = fileName;
                }
                dialog.RestoreDirectory = true;
                if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK) {
                    var stream = dialog.OpenFile();
                    if (stream != System.IO.Stream.Null) {
                        var bytes = System.Text.Encoding.UTF8.GetBytes(Browser.DocumentText);
                        stream.Write(bytes, 0, bytes.Length);
                        stream.Close();
                    }
                }
            } else {
                Browser.ShowSaveAsDialog();
            }
        }
        public void Print() {
            Browser.ShowPrintDialog();
        }
    }
}
namespace BelreVo.SDM.Properties {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class Resources {
        private static System.Resources.ResourceManager resourceMan;
        private static System.Globalization.CultureInfo resourceCulture;
        internal Resources() {
        }
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new System.Resources.ResourceManager("BelreVo.SDM.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        internal static System.Drawing.Bitmap ad08_close_x {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_close_x", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_close_x_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_close_x_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_formula_bar {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_formula_bar", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_formula_bar_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_formula_bar_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_formula_bar_hover {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_formula_bar_hover", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_print {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_print", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_print_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_print_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_print_hover {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_print_hover", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_refresh {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_refresh", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_refresh_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_refresh_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_refresh_hover {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_refresh_hover", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_save {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_save", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_save_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_save_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad08_save_hover {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad08_save_hover", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad09_arrow_left {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad09_arrow_left", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad09_arrow_left_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad09_arrow_left_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad09_arrow_left_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad09_arrow_left_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad09_arrow_right {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad09_arrow_right", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad09_arrow_right_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad09_arrow_right_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad09_arrow_right_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad09_arrow_right_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_add_tab {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_add_tab", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_add_tab_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_add_tab_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_close_tab {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_close_tab", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_close_tab_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_close_tab_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_dropdown_arrow {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_dropdown_arrow", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_dropdown_arrow_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_dropdown_arrow_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_dropdown_arrow_hover {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_dropdown_arrow_hover", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_excel_export {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_excel_export", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_excel_export_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_excel_export_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_excel_export_hover {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_excel_export_hover", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_fav_icon_off {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_fav_icon_off", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_fav_icon_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_fav_icon_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_find_icon {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_find_icon", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_find_icon_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_find_icon_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_folder {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_folder", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_folder_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_folder_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_home_icon {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_home_icon", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_home_icon_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_home_icon_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_home_icon_hover {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_home_icon_hover", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_new_folder {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_new_folder", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_new_folder_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_new_folder_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_new_folder_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_new_folder_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_open_folder_icon {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_open_folder_icon", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_open_folder_icon_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_open_folder_icon_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_open_folder_icon_hover {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_open_folder_icon_hover", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_quick_actions_icon {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_quick_actions_icon", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_quick_actions_icon_disabled {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_quick_actions_icon_disabled", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_quick_actions_icon_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_quick_actions_icon_on", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_tab_close {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_tab_close", resourceCulture); }
        }
        internal static System.Drawing.Bitmap ad10_tab_close_on {
            get { return (System.Drawing.Bitmap)ResourceManager.GetObject("ad10_tab_close_on", resourceCulture); }
        }
        internal static byte[] createSource {
            get { return (byte[])ResourceManager.GetObject("createSource", resourceCulture); }
        }
        internal static byte[] dispatchToJS {
            get { return (byte[])ResourceManager.GetObject("dispatchToJS", resourceCulture); }
        }
        internal static byte[] enterTableMode {
            get { return (byte[])ResourceManager.GetObject("enterTableMode", resourceCulture); }
        }
        internal static byte[] enterTextMode {
            get { return (byte[])ResourceManager.GetObject("enterTextMode", resourceCulture); }
        }
        internal static System.Drawing.Icon @file {
            get { return (System.Drawing.Icon)ResourceManager.GetObject("file", resourceCulture); }
        }
        internal static byte[] findChildElementWithTextContent {
            get { return (byte[])ResourceManager.GetObject("findChildElementWithTextContent", resourceCulture); }
        }
        internal static byte[] formatDate {
            get { return (byte[])ResourceManager.GetObject("formatDate", resourceCulture); }
        }
        internal static byte[] getContext {
            get { return (byte[])ResourceManager.GetObject("getContext", resourceCulture); }
        }
        internal static byte[] getFilteredTables {
            get { return (byte[])ResourceManager.GetObject("getFilteredTables", resourceCulture); }
        }
        internal static byte[] getSelection {
            get { return (byte[])ResourceManager.GetObject("getSelection", resourceCulture); }
        }
        internal static byte[] getTables {
            get { return (byte[])ResourceManager.GetObject("getTables", resourceCulture); }
        }
        internal static byte[] @global {
            get { return (byte[])ResourceManager.GetObject("global", resourceCulture); }
        }
        internal static byte[] guessRange {
            get { return (byte[])ResourceManager.GetObject("guessRange", resourceCulture); }
        }
        internal static byte[] isTableSelected {
            get { return (byte[])ResourceManager.GetObject("isTableSelected", resourceCulture); }
        }
        internal static byte[] navigationTables {
            get { return (byte[])ResourceManager.GetObject("navigationTables", resourceCulture); }
        }
        internal static byte[] nextTable {
            get { return (byte[])ResourceManager.GetObject("nextTable", resourceCulture); }
        }
        internal static byte[] numberFormatParser {
            get { return (byte[])ResourceManager.GetObject("numberFormatParser", resourceCulture); }
        }
        internal static System.Drawing.Icon pdficon {
            get { return (System.Drawing.Icon)ResourceManager.GetObject("pdficon", resourceCulture); }
        }
        internal static byte[] previousTable {
            get { return (byte[])ResourceManager.GetObject("previousTable", resourceCulture); }
        }
        internal static byte[] scrollAndHighlight {
            get { return (byte[])ResourceManager.GetObject("scrollAndHighlight", resourceCulture); }
        }
        internal static byte[] selectSource {
            get { return (byte[])ResourceManager.GetObject("selectSource", resourceCulture); }
        }
        internal static byte[] selectText {
            get { return (byte[])ResourceManager.GetObject("selectText", resourceCulture); }
        }
        internal static byte[] tableContext {
            get { return (byte[])ResourceManager.GetObject("tableContext", resourceCulture); }
        }
        internal static byte[] tableIntersection {
            get { return (byte[])ResourceManager.GetObject("tableIntersection", resourceCulture); }
        }
        internal static byte[] unhighlight {
            get { return (byte[])ResourceManager.GetObject("unhighlight", resourceCulture); }
        }
    }
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
    internal sealed class Settings : global::System.Configuration.ApplicationSettingsBase {
        private static Settings defaultInstance = (Settings)global::System.Configuration.SettingsBase.Synchronized(new Settings());
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        public Settings() { }
    }
}
