/*
 * Report option object that collects per-report service state for HTML reports and records the
 * outcome in a dialog result id. The constructor initialises ServiceManager and starts the result
 * at "IDCANCEL". GetNewState takes cached state for one keyword. CallQRFuelService requests info
 * for FuelKeywords and, through ParseResult and ResolveSingleService, builds state keyed by report
 * keyword. A successful request sets "IDM_END"; a failed request, an error reply or a failed parse
 * sets "IDCANCEL".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using BelreVo.QRLib.Report;
using BelreVo.TaskPane.FuelService;
using Newtonsoft.Json;
using BelreVo.Interop.DataService;


namespace QuickReportUI
{
    /// <summary>
    /// Request arguments that carry the report keywords to the "get_html_info" service call.
    /// </summary>
    internal class QRServiceArgsBase : ServiceArgsBase
    {
        public List<string> ReportKeywords { get; set; }
    }
    internal class FuelServiceState : ReportOpt
    {
        public FuelServiceState()
        {
            ServiceManager.InitializeService();
            state = null;
            dlgOption = new DlgOption_ViewModel(null, null);
            dlgOption.stClickedId = "IDCANCEL";
        }
        /// <summary>
        /// Null until GetNewState or ParseResult fills it.
        /// </summary>
        Dictionary<string, object> state;
        DlgOption_ViewModel dlgOption;
        IServiceBroker broker;
        public List<string> FuelKeywords { get; set; }
        public bool ResolveUrl { get; set; }

        public Dictionary<string, object> State
        {
            get
            {
                return state;
            }

            set
            {
                state = value;
            }
        }

        [JsonIgnore]
        public DlgOption_ViewModel DlgOptionViewModel
        {
            get
            {
                return dlgOption;
            }
        }

        public void GetNewState()
        {
            string sKeyWord = "CompanyDetail";
            // When the keyword is absent, neither state nor the result id changes. When present,
            // the cached dictionary object itself is edited, not a copy.
            if (ServiceManager.CurrentServiceInfo.HtmlReportStates.ContainsKey(sKeyWord) )
            {
                state = ServiceManager.CurrentServiceInfo.HtmlReportStates[sKeyWord];

                // Remove comes before Add because Dictionary.Add throws on an existing key; this
                // pair overwrites the value.
                if (state.ContainsKey("USERNAME"))
                    state.Remove("USERNAME");
                state.Add("USERNAME", ServiceManager.CurrentServiceInfo.Username);

                if (state.ContainsKey("SERIAL_NUMBER"))
                    state.Remove("SERIAL_NUMBER");
                state.Add("SERIAL_NUMBER", ServiceManager.CurrentServiceInfo.SerialNumber);

                dlgOption.stClickedId = "IDM_END";
            }
        }

        public void CallQRFuelService()
        {
            try
            {
                QRServiceArgsBase serviceargs_ = new QRServiceArgsBase();
                serviceargs_.ReportKeywords = FuelKeywords;

                string jsonsvc_ = ServiceManager.ServiceRequest("get_html_info", serviceargs_);
                Dictionary<string, object> stateServices = JsonConvert.DeserializeObject<Dictionary<string, object>>(jsonsvc_);

                // An empty reply or a true "Error" entry means cancel. A non-boolean "Error" value
                // fails the cast, and the catch below also ends in cancel.
                if (stateServices.Count == 0 || (stateServices.ContainsKey("Error") && (bool)stateServices["Error"]))
                {
                    dlgOption.stClickedId = "IDCANCEL";
                    return;
                }

                if (ParseResult(stateServices) == false)
                    dlgOption.stClickedId = "IDCANCEL";
                else
                    dlgOption.stClickedId = "IDM_END";
            }
            catch (Exception)
            {
                dlgOption.stClickedId = "IDCANCEL";
            }
            return;
        }

        /// <summary>
        /// Starts a new broker and an empty state on each call. Every entry except "Error" is
        /// turned back into JSON text with ToString and parsed into its own dictionary. Results are
        /// ANDed, so one failing service makes the call false, yet the loop goes on and successful
        /// entries stay in state.
        /// </summary>
        bool ParseResult(Dictionary<string, object> stateServices)
        {
            broker = new ServiceBroker();
            state = new Dictionary<string, object>();

            bool bRest = true;
            foreach (KeyValuePair<string, object> serviceKeyValue in stateServices)
            {
                if (serviceKeyValue.Key == "Error") continue;

                Dictionary<string, object> stateService =
                                JsonConvert.DeserializeObject<Dictionary<string, object>>(serviceKeyValue.Value.ToString());

                bRest &= ResolveSingleService(serviceKeyValue.Key, stateService);
            }
            return bRest;
        }

        /// <summary>
        /// With ResolveUrl set, SERVICE_NAME and SERVICE_LOCATION are replaced by one URL: the
        /// broker's base for that name plus the location, joined by exactly one slash. For example,
        /// "base/" and "/rpt" give "base/rpt". An empty base, or a URL without
        /// AUTHENTICATION_METHOD, returns false and the entry is not stored. Otherwise the current
        /// username and serial number overwrite any sent ones, and the entry is stored under its
        /// keyword.
        /// </summary>
        bool ResolveSingleService(string sKeyword, Dictionary<string, object> stateService)
        {
            if (ResolveUrl)
            {
                if (stateService.ContainsKey("SERVICE_NAME") && stateService.ContainsKey("SERVICE_LOCATION"))
                {
                    string sURL = broker.Url(stateService["SERVICE_NAME"].ToString());
                    if (string.IsNullOrEmpty(sURL)) return false;
                    char[] tmp = { '/' };
                    var res = new StringBuilder(sURL.TrimEnd(tmp));
                    res.Append("/");
                    res.Append(stateService["SERVICE_LOCATION"].ToString().TrimStart(tmp));

                    stateService.Remove("SERVICE_LOCATION");
                    stateService.Remove("SERVICE_NAME");
                    stateService.Add("URL", res.ToString());
                }
                if (stateService.ContainsKey("URL") && !stateService.ContainsKey("AUTHENTICATION_METHOD"))
                {
                    return false;
                }
            }
            if (stateService.ContainsKey("USERNAME"))
                stateService.Remove("USERNAME");
            stateService.Add("USERNAME", ServiceManager.CurrentServiceInfo.Username);
            if (stateService.ContainsKey("SERIAL_NUMBER"))
                stateService.Remove("SERIAL_NUMBER");
            stateService.Add("SERIAL_NUMBER", ServiceManager.CurrentServiceInfo.SerialNumber);

            state.Add(sKeyword, stateService);
            return true;
        }
    }
}
