/*
 * Runs one JSON request through a named fuel service and writes the result back into the options
 * object that described it. The QRRequestsService constructor takes a QRRequestsOpt, initializes
 * ServiceManager and starts a dialog view model in the IDCANCEL state. RunInvokeService logs on if
 * needed, sends RequestContent to the service named by FuelServiceName and replaces RequestContent
 * with the parsed reply. When anything throws, it stores a serialized ReturnValue error instead.
 * Both paths set the dialog state to IDM_END.
 */
using System;
using BelreVo.TaskPane.FuelService;
using Newtonsoft.Json.Linq;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.Service;
using Newtonsoft.Json;
using BelreVo.Utilities.Office;

namespace QuickReportUI
{
    class QRRequestsServiceArgsBase : ServiceArgsBase
    {
        public JObject RequestContent { get; set; }
    }

    class QRRequestsOpt : ReportOpt
    {
        public string RequestKeyword { get; set; }
        public string RequestVersion { get; set; }
        public string RequestId { get; set; }
        public JObject RequestContent { get; set; }
        public string CallerName { get; set; }
        public string CallerVersion { get; set; }
        public string FuelServiceName { get; set; }
        public string UseProgressCallback { get; set; }
    }

    class QRRequestsService
    {
        /// <summary>
        /// Static, so logon is tried only until a call gets past the logon step; if IsOnline or
        /// LogOn throws, the flag stays true and the next call tries again.
        /// </summary>
        static bool bAutoLogon = true;
        private BelreVo.QRLib.Report.DlgOption_ViewModel dlgOption;
        public BelreVo.QRLib.Report.DlgOption_ViewModel DlgOptionViewModel
        {
            get { return dlgOption; }
        }

        private QRRequestsOpt qrRequestOpt;

        public QRRequestsService(QRRequestsOpt qrRequestOpt_)
        {
            qrRequestOpt = qrRequestOpt_;
            ServiceManager.InitializeService();

            dlgOption = new BelreVo.QRLib.Report.DlgOption_ViewModel(null, null);
            dlgOption.stClickedId = "IDCANCEL";
        }

        class ProgressInfo
        {
            public ProgressInfo() { message = ""; }
            public string message { get; set; }
        }

        /// <summary>
        /// Wraps the message in an Options command with keyword progressCallback, serializes it to
        /// JSON and hands it to FdsXlc.FctCommand; the by-ref reply string is discarded.
        /// </summary>
        static private void ProgressCallback(string sProgressMessage)
        {
            ProgressInfo oProgressInfo = new ProgressInfo() { message = sProgressMessage };

            var oOpt = new Options()
            {
                keyword = "progressCallback",
                flag = oProgressInfo
            };

            string json_text = JsonConvert.SerializeObject(oOpt);
            string empty = "";
            FdsXlc.FctCommand(json_text, ref empty);
        }

        public void RunInvokeService()
        {
            try
            {
                if ( bAutoLogon && !FdsApi.IsOnline() )
                {
                    FdsApi.LogOn();
                }
                bAutoLogon = false;

                string strFuelServiceName = qrRequestOpt.FuelServiceName;
                if (String.IsNullOrEmpty(strFuelServiceName))
                {
                    throw new Exception(String.Format("Can't run the request, no fuel service name available for {0}", qrRequestOpt.RequestKeyword));
                }

                QRRequestsServiceArgsBase oArgument = new QRRequestsServiceArgsBase();
                oArgument.RequestContent = qrRequestOpt.RequestContent;

                string strResults;
                // The callback is passed only when UseProgressCallback is exactly "1" and the
                // progress meter is shown; any other value, including null, passes null.
                if ("1" == qrRequestOpt.UseProgressCallback && BelreVo.Utilities.Office.ProgressMeterWrapperImpl.ShowProgressMeter)
                {
                    strResults = ServiceManager.ServiceRequest(strFuelServiceName, oArgument, true, ProgressCallback);
                }
                else
                {
                    strResults = ServiceManager.ServiceRequest(strFuelServiceName, oArgument, true, null);
                }
                // The reply must parse as a JSON object; otherwise JObject.Parse throws and the
                // catch below stores an error instead.
                qrRequestOpt.RequestContent = JObject.Parse(strResults);

                dlgOption.stClickedId = "IDM_END";
            }
            catch (System.Exception ex)
            {
                // Joins the outer and inner messages with " - ", so an outer "Request failed" and
                // an inner "Timeout" give "Request failed - Timeout"; only one level of
                // InnerException is read.
                string bug = ex.Message;
                if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                    bug += " - " + ex.InnerException.Message;
                ReturnValue error = new ReturnValue();
                error.hr = ReturnValue.E_FAIL;
                error.stderr = bug;
                qrRequestOpt.RequestContent = JObject.FromObject(error);
                dlgOption.stClickedId = "IDM_END";
            }
        }
    }
}
