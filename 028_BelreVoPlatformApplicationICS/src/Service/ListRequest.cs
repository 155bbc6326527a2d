/*
 * Listing request for one directory. Type chooses the service function, while the directory path
 * is always sent as DIRECTORY.
 */
using BelreVo.Platform.Application.ICS.IO;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
	public class ListRequest : IcsServiceRequest
	{
		public FilePathInfo Directory { get; set; }

		public ListRequestType Type { get; set; }

		public override IDictionary<string, string> Arguments
		{
			get
			{
				var arguments = new Dictionary<string, string>();
				{
					arguments["DIRECTORY"] = Directory.ToString();
				}
				return arguments;
			}
		}

		public override string Function
		{
			get
			{
				switch (Type)
				{
					case ListRequestType.Charts: return "ListTemplates";
					case ListRequestType.Chartlists: return "ListChartlists";
					// Any Type other than Charts or Chartlists maps to ListAllDocuments.
					default: return "ListAllDocuments";
				}
			}
		}
	}
}
