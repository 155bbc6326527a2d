/*
 * Request for FetchWorkspaceSettings that carries up to two optional state strings in one argument
 * dictionary. The properties read and write that dictionary directly. The request counts as
 * executable only once at least one state has been set.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Service
{
	public class FetchWorkspaceSettingsRequest : IcsServiceRequest
	{
	    private static readonly string InstanceDocumentStateKey = "MY_INSTANCE_DOCUMENT_ICS_CHART";
	    private static readonly string SharedStatePublicStateKey = "SHARED_STATE_PUBLIC";

	    private Dictionary<string, string> _arguments = new Dictionary<string, string>();

		public override string Function => "FetchWorkspaceSettings";

		public string InstanceDocumentState
		{
			get
			{
			    // Returns null when this state was never set.
			    Arguments.TryGetValue(InstanceDocumentStateKey, out var state);

			    return state;
			}

			set
			{
				// Null or empty values are ignored, so assigning an empty string cannot clear a
				// state; the earlier value stays.
				if (string.IsNullOrEmpty(value))
				{
					return;
				}

				Arguments[InstanceDocumentStateKey] = value;
			}
		}

	    public string SharedStatePublicState
	    {
	        get
	        {
	            Arguments.TryGetValue(SharedStatePublicStateKey, out var state);

	            return state;
	        }

	        set
	        {
	            if (string.IsNullOrEmpty(value))
	            {
	                return;
	            }

	            Arguments[SharedStatePublicStateKey] = value;
	        }
	    }

        public override IDictionary<string, string> Arguments => _arguments;

		public override bool IsExecutable()
		{
			return Arguments.Count > 0;
		}
	}
}
