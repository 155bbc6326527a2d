/*
 * Sends a report query to a remote fuel service and returns the service's answer as text. The
 * query is serialized, wrapped as one "command" action under parameters.query, and sent through
 * ServiceManager to the service name that the query keyword maps to. The reply's first result
 * element is returned. Failures come back as a serialized error ReturnValue rather than as an
 * exception.
 */
using BelreVo.TaskPane.FuelService;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using QuickReportUI;
using System;
using System.Collections.Generic;


namespace BelreVo.QRLib.Service {
    //*********************************************************************************
    internal class RemoteFctCommandFuelService : IRemoteFctCommand {
        public RemoteFctCommandFuelService() {
            // Runs on each construction so ServiceManager is set up before ExecuteImpl sends any
            // request.
            ServiceManager.InitializeService();
        }

        internal class QRServiceArgsBase : ServiceArgsBase {
            public JObject RequestContent { get; set; }
        }

        //*************************************************************************************
        internal class CommandParameters { public JObject query; }
        internal class CommandAction {
            public string action;
            public CommandParameters parameters;
        }
        internal class CommandQuery {
            public List<CommandAction> command = new List<CommandAction>(1);
        }

        //*********************************************************************************

        protected override String ExecuteImpl(Query query) {

            string queryContent = JsonConvert.SerializeObject(query);

            // Produces {"command":[{"action":"command","parameters":{"query":{...}}}]}; the
            // collection initializer adds to the list CommandQuery already creates.
            var formattedQuery = new CommandQuery {
                command = {
                    new CommandAction  { action = "command", parameters = new CommandParameters {
                        query = JObject.Parse(queryContent),
                    }}
                }
            };
            var jsonRequestContent = JsonConvert.SerializeObject(formattedQuery);

            string ret;
            JToken jToken;
            try {
                // A keyword with no mapped service is turned into an exception so it reaches the
                // error reply in the catch block.
                var fltFuelServiceName = Repository.Instance.FuelServiceInfo.GetServiceName(query.Keyword);
                if( string.IsNullOrEmpty(fltFuelServiceName) )
                    throw new Exception(string.Format("Can't run the request, no fuel service name available for {0}", query.Keyword));

                var serviceArgs = new QRServiceArgsBase { RequestContent = JObject.Parse(jsonRequestContent) };

                ret = ServiceManager.ServiceRequest(fltFuelServiceName, serviceArgs, true, null);
            } catch (Exception e) {
                var msg = e.Message;
                // Appends the inner exception's message after " - " so the underlying cause
                // reaches stderr.
                if (e.InnerException != null && !string.IsNullOrEmpty(e.InnerException.Message))
                    msg += " - " + e.InnerException.Message;
                return new ReturnValue { hr = ReturnValue.E_FAIL, stderr = msg }.ToJson();
            }
            if (string.IsNullOrEmpty(ret))
                return string.Empty;

            // If the reply has no result[0], the whole reply text is returned unchanged.
            jToken = JObject.Parse(ret).SelectToken("result[0]", false);
            if (jToken != null)
                ret = jToken.ToString();

            if (!string.IsNullOrEmpty(ret))
                return ret; //returns resulting fct
            return string.Empty; //or empty string
        }
    }
}
