using System;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.General.IcsService
{
	/// <summary>
	/// This class is a service protocol Request message object
	/// </summary>
	public class FetchIrnCustomFieldsRequest : IcsServiceRequest
	{
		// The name of the Service Function to call.
		private const string FunctionName = "FetchIrnCustomFields";

		/// <summary>
		/// Gets the ICS FDS Service Function to be invoked for this request.
		/// Ensure the respective Function is present in the <c>FDSUri</c> node within the 'ICS.config' xml.
		///	Once completed, the specified Function (defined by the value returned here) will be used in the request Uri
		/// constructor (in this base class).
		/// </summary>
		public override string Function => FunctionName;
	}
}
