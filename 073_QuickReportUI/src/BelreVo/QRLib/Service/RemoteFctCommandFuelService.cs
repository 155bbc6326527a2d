using BelreVo.TaskPane.FuelService;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using QuickReportUI;
using System;
using System.Collections.Generic;

namespace BelreVo.QRLib.Service
{
	/// <summary>
	/// Remote fct command implementation with the Fuel service.
	/// </summary>
	internal class RemoteFctCommandFuelService : IRemoteFctCommand
	{
		// constructor, which also initializes the service.
		public RemoteFctCommandFuelService()
		{
			ServiceManager.InitializeService();
		}

		protected override string ExecuteImpl(Query query)
		{
			// The Query is round-tripped through JSON so that it can be nested as a JObject inside
			// the {"command":[{"action":"command","parameters":{"query":...}}]} envelope.
			string strQuery = JsonConvert.SerializeObject(query);
			// construct the query action that needs to pass to the service layer
			CommandAction act = new CommandAction();
			act.action = "command";
			act.parameters = new CommandParameters();
			act.parameters.query = JObject.Parse(strQuery);

			// main query packet which we will serialize and sent to the fuel service(this is serializable format)
			CommandQuery cq = new CommandQuery();
			cq.command.Add(act);
			string interopRequest = JsonConvert.SerializeObject(cq);
			string strResult;
			try
			{
				// find the compiled version of the servicename for the keyword we have in the request
				string serviceName = Repository.Instance.FuelServiceInfo.GetServiceName(query.Keyword);

				// Without a service name the request cannot be routed; throwing here lets the
				// catch below report it as an E_FAIL reply.
				if (string.IsNullOrEmpty(serviceName))
					throw new Exception(string.Format("Can't run the request, no fuel service name available for {0}", query.Keyword));

				QRServiceArgsBase qrServiceArgs = new QRServiceArgsBase();
				qrServiceArgs.RequestContent = Newtonsoft.Json.Linq.JObject.Parse(interopRequest);
				strResult = ServiceManager.ServiceRequest(serviceName, qrServiceArgs, true, null);
			}
			catch (Exception ex)
			{
				string sErrorMsg = ex.Message;
				if (ex.InnerException != null && !string.IsNullOrEmpty(ex.InnerException.Message))
				{
					sErrorMsg += " - " + ex.InnerException.Message;
				}

				// Failures come back as a ReturnValue JSON string instead of an exception, so
				// Execute still parses a valid object.
				return new ReturnValue() { hr = ReturnValue.E_FAIL, stderr = sErrorMsg }.ToJson();
			}

			// with the fuel service this result never evaluate to null
			if (string.IsNullOrEmpty(strResult))
				return string.Empty;   

			// the result would be then of format array [0 index for interop response, 1 index for fuel service screen factorize]
			Newtonsoft.Json.Linq.JToken tokensResultJson = Newtonsoft.Json.Linq.JObject.Parse(strResult).SelectToken("result[0]", false);
			if (tokensResultJson != null)
				strResult = tokensResultJson.ToString();  // so for .NET CLR interop will provide us interop result

			if (!string.IsNullOrEmpty(strResult))
				return strResult;
			else
				return string.Empty;
		}

		/// <summary>
		/// Defines the action packet. Like 
		/// action = 'id'
		/// parameters = 'values'
		/// </summary>
		internal class CommandAction
		{
			public string action;
			public CommandParameters parameters;
		}

		/// <summary>
		/// Defined the parameters of the query. Like event, querytype, querybody
		/// </summary>
		internal class CommandParameters
		{
			public Newtonsoft.Json.Linq.JObject query;
		}

		/// <summary>
		/// Command query as list, which will be passed to the finalize seiralization to the object of this class and then handle request properly.
		/// </summary>
		internal class CommandQuery
		{
			public List<CommandAction> command = new List<CommandAction>(1);
		}

		internal class QRServiceArgsBase : ServiceArgsBase
		{
			public Newtonsoft.Json.Linq.JObject RequestContent { get; set; }
		}

	}
}
