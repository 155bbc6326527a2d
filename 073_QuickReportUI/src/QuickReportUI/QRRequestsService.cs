using BelreVo.QRLib.Report;
using BelreVo.QRLib.Service;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace QuickReportUI
{
	/// <summary>
	/// QuickReport Fuels arguments
	/// </summary>
	internal class QRRequestsServiceArgsBase : ServiceArgsBase
	{
		// List of all input keywords
		public Newtonsoft.Json.Linq.JObject RequestContent { get; set; }
	}

	internal class QRRequestsOpt :  ReportOpt
	{
		// the request keyword that we are sending.
		public string RequestKeyword { get; set; }
		// the request version, right now this is not being used since we are always sending default version of the request we support
		public string RequestVersion { get; set; }
		// request id that executes the request based on its id.
		public string RequestId { get; set; }
		// this is the main data that we sends and receive back from fuel service.
		public Newtonsoft.Json.Linq.JObject RequestContent { get; set; }
		// caller name that needs to pass to the belrevo usage logging.
		public string CallerName { get; set; }
		// version number of the caller request that needs to pass to the belrevo logging.
		public string CallerVersion { get; set; }
		// compiled fuel service name which we will call to process the request.
		public string FuelServiceName { get; set; }
		// flag to determine whether progress meter needs to run or not.
		public string UseProgressCallback { get; set; }
	}
	internal class QRRequestsService
	{
		// holds true if process is being launched for the first time.
		static bool bAutoLogon = true;
		// Keeps track of window return value
		private DlgOption_ViewModel dlgOption;
		// input to the service, also holds for the output after the service has completed its job.
		private QRRequestsOpt qrRequestOpt;
		public DlgOption_ViewModel DlgOptionViewModel { get { return dlgOption; } }

		public QRRequestsService (QRRequestsOpt qrRequestOpt_)
		{
			qrRequestOpt = qrRequestOpt_;
			ServiceManager.InitializeService();
			dlgOption = new DlgOption_ViewModel(null, null);
			// stClickedId starts as "IDCANCEL" and is replaced with "IDM_END" when the run ends,
			// on success and on error alike.
			dlgOption.stClickedId = "IDCANCEL";
		}

		// progress callback message that we will keep sending to the task pane
		// every several time.
		class ProgressInfo
		{
			public ProgressInfo()
			{
				message = "";
			}
			public string message { get; set; }
		}

		// progress callback for pyfact, keeps passing the message back to service layer, which will be returned back to task pane,
		// list updated accordingly.
		private static void ProgressCallback(string sProgressMessage)
		{
			// The progress text goes to the native library's "progressCallback" command as
			// {"keyword":"progressCallback","flag":{"message":...}}. Its reply and status are
			// ignored.
			ProgressInfo pi = new ProgressInfo() { message = sProgressMessage };
			Options options = new Options() { keyword = "progressCallback", flag = pi };

			string jsonQuery = JsonConvert.SerializeObject(options);
			string reply = "";
			FdsXlc.FctCommand(jsonQuery, ref reply);
		}

		// main function to call the service and get response back to the caller.
		public void RunInvokeService()
		{
			try
			{
				// logon to fuelservice if not already logged on
				if (bAutoLogon && !FdsApi.IsOnline())
				{
					FdsApi.LogOn();
				}
				// The flag is cleared after the logon check, so later requests never try to log on
				// again.
				bAutoLogon = false;

				string serviceName = qrRequestOpt.FuelServiceName; 

				if (string.IsNullOrEmpty(serviceName))
					throw new Exception(string.Format("Can't run the request, no fuel service name available for {0}", qrRequestOpt.RequestKeyword)); 

				// Add service arguments and load the invoke service
				QRRequestsServiceArgsBase qrServiceArgs = new QRRequestsServiceArgsBase();
				qrServiceArgs.RequestContent = qrRequestOpt.RequestContent;

				string strResult;
				// only attach progress call back for applicable keywords
				if ((qrRequestOpt.UseProgressCallback == "1") && ProgressMeterWrapperImpl.ShowProgressMeter)
				{
					strResult = ServiceManager.ServiceRequest(serviceName, qrServiceArgs, true, ProgressCallback);  
				}
				else
				{
					strResult = ServiceManager.ServiceRequest(serviceName, qrServiceArgs, true, null);  // On Error logic is in ServiceManager, it returns string error
				}

				// Update request content with result
				// There is no decision for output valid json hence no error handling needed here
				qrRequestOpt.RequestContent = Newtonsoft.Json.Linq.JObject.Parse(strResult);
				dlgOption.stClickedId = "IDM_END";  
			}
			catch (Exception exc)
			{
				// If caller is looking for error return back the error information to the user
				string sErrorMsg = exc.Message;
				if (exc.InnerException != null && !string.IsNullOrEmpty(exc.InnerException.Message))
				{
					sErrorMsg += " - " + exc.InnerException.Message;
				}
				QuickReportUI.ReturnValue errRetVal = new QuickReportUI.ReturnValue();
				errRetVal.hr = ReturnValue.E_FAIL;
				errRetVal.stderr = sErrorMsg;

				// Update request content with error report
				qrRequestOpt.RequestContent = JObject.FromObject(errRetVal);
				dlgOption.stClickedId = "IDM_END";
			}
		}
	}
}
