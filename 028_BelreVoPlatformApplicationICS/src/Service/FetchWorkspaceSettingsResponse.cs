/*
 * Reply to FetchWorkspaceSettings. The protocol treats a null or empty WorkspaceJsonState as
 * invalid and reports a failure.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
	[Serializable]
	[XmlRoot]
	public class FetchWorkspaceSettingsResponse : IcsServiceResponse
	{
		[XmlElement]
		public string WorkspaceJsonState { get; set; }

		public override bool IsValid()
		{
			return !string.IsNullOrEmpty(WorkspaceJsonState);
		}
	}
}
