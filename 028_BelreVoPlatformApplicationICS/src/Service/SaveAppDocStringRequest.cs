/*
 * Request for SaveAppDocString that stores Value under a key for a file named by name and
 * signature. The four properties are copied into a fresh dictionary on every read, and unset ones
 * are encoded as empty values.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Service
{
	public class SaveAppDocStringRequest : IcsServiceRequest
	{
		private const string FunctionName = "SaveAppDocString";

		public string FileName { get; set; }

		public string FileSignature { get; set; }

		public string Key { get; set; }

	    public string Value { get; set; }

		public override IDictionary<string, string> Arguments => 
            new Dictionary<string, string>
		    {
	                ["FILENAME"] = FileName,
	                ["FILESIGNATURE"] = FileSignature,
	                ["KEY"] = Key,
                    ["VALUE"] = Value
            };

	    public override string Function => FunctionName;
	}
}
