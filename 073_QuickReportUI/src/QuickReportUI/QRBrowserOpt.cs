/*
 * Defines the option types used by the browser keyword. They are deserialized from the command's
 * reportopt JSON, changed by the browser controller, and serialized back as reportopt in the
 * result. The dialog view model is excluded from JSON. Each OptQRBrowser creates its own view
 * model whose clicked id starts as IDCANCEL, so closing the dialog without a status from the page
 * reports a cancel.
 */
using System.Collections.Generic;
using BelreVo.QRLib.Report;
using Newtonsoft.Json;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;



namespace QuickReportUI
{
    class QRBrowserFile
    {
        public string Keyword
        {
            get;
            set;
        }

        public string Data
        {
            get;
            set;
        }

        /// <summary>
        /// Set to true by the controller only when the page overwrites a file that is already
        /// listed. Newly appended files keep false.
        /// </summary>
        public bool IsDirty
        {
            get;
            set;
        }

    }

    class QRBrowserOption
    {
        public string Ticker
        {
            get;
            set;
        }

        public string JsonReportOption
        {
            get;
            set;
        }

        public List<QRBrowserFile> Files
        {
            get;
            set;
        }

        public string RemoteConfigQuery
        {
            get;
            set;

        }
    }

    class QRBrowserDebug
    {
        public bool DisableSecureWhitelisting
        {
            get;
            set;
        }

        public QRBrowserDebug()
        {
            this.DisableSecureWhitelisting = false;
        }
    }

    class OptQRBrowser : ReportOpt
    {


        private DlgOption_ViewModel dlgOption;

        /// <summary>
        /// Excluded from JSON, so the clicked id travels in dialogid rather than inside reportopt.
        /// </summary>
        [JsonIgnore]
        public DlgOption_ViewModel DlgOptionViewModel
        {
            get { return dlgOption; }
        }

        public Dictionary<string, object> BrowserState
        {
            get;
            set;
        }

        public QRBrowserOption BrowserOption
        {
            get;
            set;
        }

        public QRBrowserDebug BrowserDebug
        {
            get;
            set;
        }

        /// <summary>
        /// The view model is created here, with no JSON input, and its clicked id starts as
        /// "IDCANCEL". That value is what FctCommandImpl returns when the page never sends a
        /// status.
        /// </summary>
        public OptQRBrowser()
        {
            dlgOption = new DlgOption_ViewModel(null, null);
            dlgOption.stClickedId = "IDCANCEL";

        }
    }

}
