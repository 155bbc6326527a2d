using Newtonsoft.Json;
using System.Collections.Generic;
using System.ComponentModel;

namespace BelreVo.QRLib.Service
{
	internal class Parameters
	{
		public string id;
		public string ShowModeOption;
		public Dictionary<string, string> option;
		public object reportopt;
		public Parameters(object reportopt_, string strKeyword)
		{
			// The constructor that takes a keyword always creates option, so SetKeyword and
			// Keyword work on the result. The parameterless constructor leaves option null.
			id = "";
			ShowModeOption = "";
			reportopt = reportopt_;
			option = new Dictionary<string, string>(10);
			SetKeyword(strKeyword);
		}
		public Parameters()
		{
		}
		public bool SetKeyword(string strKeyword)
		{
			if (option == null)
				return false;
			else
			{
				option["keyword"] = strKeyword;
				return true;
			}
		}
		public string Keyword()
		{
			if (option == null)
				return "";
			else
			{
				// The indexer throws KeyNotFoundException when option exists but "keyword" was
				// never set.
				return option["keyword"];
			}
		}
	}
	internal class Action
	{
		public string action = "";
		public Parameters parameters;
	}
	internal class Query
	{
		public List<Action> command = new List<Action>(10);

		[JsonIgnore]
		public string Keyword { get; set; }
		public void Add(Action action)
		{
			// Only the first action added to an empty query sets Keyword, and only when Keyword is
			// still empty. Keyword selects the service name and is kept out of the serialized
			// JSON.
			if (string.IsNullOrEmpty(Keyword) && command.Count == 0)
				Keyword = action.parameters.Keyword();
			command.Add(action);
		}
	}

	internal class RemoteFctParams
	{
		public RemoteFctParams(bool useFuelService)
		{
			// The useFuelService argument is ignored; the service type is always eFuelService.
			serviceType = RemoteFctCommandFactory.ServiceType.eFuelService;
		}
		public RemoteFctCommandFactory.ServiceType serviceType
		{
			get;
			set;
		}
	}

	internal static class RemoteFctCommandFactory
	{
		public enum ServiceType
		{
			[Description("Remote call using FuelService")]
			eFuelService = 1,
		}

		private static RemoteFctCommandFuelService remoteFctService;

		public static IRemoteFctCommand RemoteFctService(ServiceType servicetype)
		{
			// The argument is overwritten, so every call returns the same lazily created
			// FuelService instance. The creation is not guarded against concurrent first calls.
			servicetype = ServiceType.eFuelService;

			switch (servicetype)
			{
				case ServiceType.eFuelService:  
					if (remoteFctService == null)
					{
						remoteFctService = new RemoteFctCommandFuelService();
					}
					return remoteFctService;
			}

			return null;
		}
	}

	/// <summary>
	/// Remote Fct command. This interface needs to be overidden to be
	/// implemented. Right now the remote fct command is implemented
	/// using the Fuel service.
	/// </summary>
	internal abstract class IRemoteFctCommand
	{
		/// <summary>
		/// result of the job enqued to remote source
		/// </summary>
		public class Result
		{
			public string rawValue = null;
			public Newtonsoft.Json.Linq.JObject parsedJson = null;
		}
		/// <summary>
		/// Get result from the remote server by passing the query content.
		/// </summary>
		/// <param name="query"></param>
		/// <returns>returns the result back to the parent, with source of the query</returns>
		public Result Execute(Query query)
		{
			Result result = new Result();
			result.rawValue = ExecuteImpl(query);
			// A null or empty reply leaves parsedJson null. A non-empty reply that is not a JSON
			// object makes JObject.Parse throw out of Execute.
			if (result.rawValue != null && result.rawValue.Length > 0)
			{
				result.parsedJson = Newtonsoft.Json.Linq.JObject.Parse(result.rawValue);
			}

			return result;
		}

		protected abstract string ExecuteImpl(Query query);
	}


}
