/*
 * Holds the string names of the JavaScript events, with one static readonly field per event.
 */
namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// The fields are static readonly rather than const, so they are fixed when the class
    /// initializes but cannot appear in switch case labels or attribute arguments.
    /// </summary>
    public static class JSEventNames
    {
        /// <summary>
        /// JS events
        /// </summary>
        public static readonly string OnArgsLoaded = "onArgsLoaded";

        public static readonly string OnSave = "onSave";
        public static readonly string OnClosing = "onClosing";
        public static readonly string OnRefreshData = "onRefreshData";
        public static readonly string OnSetActivePortfolios = "onSetActivePortfolios";
        public static readonly string OnVisible = "onVisible";
        public static readonly string OnHidden = "onHidden";

        public static readonly string OnPrint = "onPrint";
        /// <summary>
        /// The string is the full word "onPrintMultiple" although the field name is shortened; code
        /// that matches raw event strings must use the string value.
        /// </summary>
        public static readonly string OnPrintMulti = "onPrintMultiple";
        public static readonly string OnDownload = "onDownload";
        /// <summary>
        /// Same pattern: the value spells out "Multiple" while the field name does not.
        /// </summary>
        public static readonly string OnDownloadMulti = "onDownloadMultiple";
        public static readonly string OnDownloadMultiReports = "onDownloadMultipleReports";
        public static readonly string OnSymbolsChanged = "onSymbolsChanged";
        public static readonly string OnSetFocusOnIdentifierWidget = "onSetFocusOnIdentifierWidget";
        public static readonly string OnNavStateChanged = "onNavStateChanged";

        public static readonly string OnScriptPDF = "onScriptPDF";
        public static readonly string OnScriptPrint = "onScriptPrint";
        public static readonly string OnScriptSpreadSheet = "onScriptSpreadSheet";
        public static readonly string OnScriptDocument = "onScriptDocument";

        // UI State events
        public static readonly string OnEditTab = "onEditTab";

        public static readonly string OnAddSubTab = "onAddSubTab";
        public static readonly string OnRestoreTab = "onRestoreTab";
        public static readonly string OnFitToScreen = "onFitToScreen";
        public static readonly string OnRTReconnect = "onRTReconnect";

        public static readonly string OnMessage = "onMessage";
    }
}
