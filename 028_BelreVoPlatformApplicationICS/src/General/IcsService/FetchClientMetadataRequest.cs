using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.General.IcsService
{
	/// <summary>
	/// This class is a service protocol Request message object
	/// </summary>
	public class FetchClientMetadataRequest : IcsServiceRequest
	{
		// The name of the Service Function to call.
		private const string FunctionName = "FetchClientMetadata";
		/// <summary>
		/// This is the client URL sent as the CLIENT_URL argument.
		/// </summary>
		private string _url;

		/// <summary>
		/// Gets the ICS FDS Service Function to be invoked for this request.
		/// Ensure the respective Function is present in the <c>FDSUri</c> node within the 'ICS.config' xml.
		///	Once completed, the specified Function (defined by the value returned here) will be used in the request Uri
		/// constructor (in this base class).
		/// </summary>
		public override string Function => FunctionName;

		/// <summary>
		/// Gets the function specific argument dictionary.
		/// Each base class will encapsulate the keywords required for each function (argument).
		/// </summary>
		public override IDictionary<string, string> Arguments
		{
			// A new dictionary is built on every read, so changes made by a caller never affect
			// the request.
			get
			{
				var arguments = new Dictionary<string, string>();

				// REQUIRED: CLIENT_URL
				arguments["CLIENT_URL"] = URL;

				return arguments;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="FetchClientMetadataRequest"/> class.
		/// </summary>
		/// <param name="url">The url with which to lookup client metadata.</param>
		public FetchClientMetadataRequest(string url)
		{
			_url = url;
		}

		/// <summary>
		/// Gets the URL.
		/// </summary>
		/// <value>The URL.</value>
		public string URL
		{
			get { return _url; }
		}
	}
}
