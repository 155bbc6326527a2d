using BelreVo.Interop.DataService;
using BelreVo.QRLib.Report;
using BelreVo.TaskPane.FuelService;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace QuickReportUI
{
	/// <summary>
	/// QuickReport Fels arguments
	/// </summary>
	internal class QRServiceArgsBase : ServiceArgsBase
	{
		// List of all input keywords
		public List<string> ReportKeywords { get; set; }
	}

	/// <summary>
	/// Fuel service implementation for State
	/// </summary>
	internal class FuelServiceState : ReportOpt
	{
		// List of fuel service names that needs to run
		public List<string> FuelKeywords { get; set; }
		// Flag to determine if url needs to be resolved or not 
		public bool ResolveUrl { get; set; }

		// resultant dictionary object
		private Dictionary<string, object> state;	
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

		// Keeps track of window return value
		private DlgOption_ViewModel dlgOption;

		[JsonIgnore]
		public DlgOption_ViewModel DlgOptionViewModel { get { return dlgOption; } }

		// Ref to service broker to resolve url names
		IServiceBroker broker;

		// Constructor, initializes pre defined values
		public FuelServiceState()
		{
			// stClickedId starts as "IDCANCEL", so a state that is never filled reads as
			// cancelled.
			ServiceManager.InitializeService();
			state = null;
			dlgOption = new DlgOption_ViewModel(null, null);
			dlgOption.stClickedId = "IDCANCEL";
		}

		/// <summary>
		/// Useful for comapny detail reports
		/// </summary>
		public void GetNewState()
		{
			var htmlState = ServiceManager.CurrentServiceInfo.HtmlReportStates;
			string key = "CompanyDetail";
			if (htmlState.ContainsKey(key))
			{
				// state is the same dictionary held in HtmlReportStates, not a copy, so adding
				// USERNAME and SERIAL_NUMBER also changes the shared entry.
				state = htmlState[key];
				// validate state before returing
				if (state.ContainsKey("USERNAME"))
				{
					state.Remove("USERNAME");
				}
				state.Add("USERNAME", ServiceManager.CurrentServiceInfo.Username);

				if (state.ContainsKey("SERIAL_NUMBER"))
				{
					state.Remove("SERIAL_NUMBER");
				}
				state.Add("SERIAL_NUMBER", ServiceManager.CurrentServiceInfo.SerialNumber);

				dlgOption.stClickedId = "IDM_END";
			}
		}

		/// <summary>
		/// Call Fuel services, from the command manager
		/// </summary>
		public void CallQRFuelService()
		{
			try
			{
				QRServiceArgsBase qrServiceArgs = new QRServiceArgsBase();	
				qrServiceArgs.ReportKeywords = FuelKeywords;                          // Properties set to be sent to service
				string strResult = ServiceManager.ServiceRequest("get_html_info", qrServiceArgs, false, null); // Service Name is get_html_info as of now.
				var stateServices = JsonConvert.DeserializeObject<Dictionary<string, object>>(strResult);
				// An empty reply or "Error": true counts as failure. A reply without a boolean
				// under "Error" makes the cast throw, which the catch also treats as cancel.
				if (stateServices.Count == 0 || (stateServices.ContainsKey("Error") && (bool)stateServices["Error"]))
				{
					// Error found
					dlgOption.stClickedId = "IDCANCEL";
					return;
				}

				bool bretFlag = ParseResult(stateServices);
				if (bretFlag == false)
				{
					dlgOption.stClickedId = "IDCANCEL";
					return;
				}

				// everything is succesfull
				dlgOption.stClickedId = "IDM_END";
			}
			catch (Exception)
			{
				dlgOption.stClickedId = "IDCANCEL";
			}
		}

		/// <summary>
		/// Parse result obtained from calling the Fuel service
		/// </summary>
		/// <param name="stateServices">State dict object of format {Keyword1:[[],[]], Keyword2: [[]...]..}</param>
		/// <returns>True if successful, else false</returns>
		private bool ParseResult(Dictionary<string, object> stateServices)
		{
			broker = new ServiceBrokerClass();
			// The state is rebuilt on every call. A single failing keyword makes the overall
			// result false, but later keywords are still resolved.
			state = new Dictionary<string, object>();
			bool bret = true;

			foreach (var stateService in stateServices)
			{
				if (stateService.Key == "Error") continue;

				Dictionary<string, object> serviceArgs = JsonConvert.DeserializeObject<Dictionary<string, object>>(stateService.Value.ToString());
				// Each value is turned back into its JSON text and deserialized into its own
				// dictionary.
				bret &= ResolveSingleService(stateService.Key, serviceArgs);
			}
			return bret;
		}

		/// <summary>
		/// Resolve a single keyword based on fuel service name and service location
		/// </summary>
		/// <param name="keyword">input keyword (Ex: Equity, CompanyDetail..)</param>
		/// <param name="stateService">Single fuel service result in JSON Dictionary format</param>
		/// <returns>returns true on successfully resolving single service</returns>
		private bool ResolveSingleService(string keyword/*Equity*/, Dictionary<string, object> stateService)
		{
			if (ResolveUrl)
			{  
				if (stateService.ContainsKey("SERVICE_NAME") && stateService.ContainsKey("SERVICE_LOCATION"))
				{
					// Format of URL: Var1_name + separator + Var2
					// Ex: - FDSXL/QuickReport
					//     - python37/services
					//     - Resource/Account
					string svcURL = broker.Url(stateService["SERVICE_NAME"].ToString());
					if (string.IsNullOrEmpty(svcURL)) 
					{
						// Problem reading url
						return false;
					}
					else
					{
						char[] delimiters = new char[] { '/' };
						StringBuilder url = new StringBuilder(svcURL.TrimEnd(delimiters));
						url.Append("/");
						url.Append(stateService["SERVICE_LOCATION"].ToString().TrimStart(delimiters));
						string resolved = url.ToString();

						// Add to resolved dict
						stateService.Remove("SERVICE_LOCATION");
						stateService.Remove("SERVICE_NAME");
						stateService.Add("URL", resolved);
					}
				}
				// Validate, basically if this is a webpane url
				// check if all required keyword are present
				if (stateService.ContainsKey("URL") && !stateService.ContainsKey("AUTHENTICATION_METHOD"))
				{
					// Incomplete keyword-value
					return false;
				}
			}

			if (stateService.ContainsKey("USERNAME"))
			{
				stateService.Remove("USERNAME");
			}
			stateService.Add("USERNAME", ServiceManager.CurrentServiceInfo.Username);

			if (stateService.ContainsKey("SERIAL_NUMBER"))
			{
				stateService.Remove("SERIAL_NUMBER");
			}
			stateService.Add("SERIAL_NUMBER", ServiceManager.CurrentServiceInfo.SerialNumber);
			// Add throws if a keyword is repeated, which cannot happen here because the keys come
			// from one dictionary.
			state.Add(keyword, stateService);
			return true;
		}
	}
}
