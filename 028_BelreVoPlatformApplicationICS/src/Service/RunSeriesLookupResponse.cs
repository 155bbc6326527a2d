/*
 * Reply to RunSeriesLookup that carries its result string in Value. Two factory methods build bare
 * Cancel and Failure replies with no message and no Value.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
	[Serializable]
	[XmlRoot("RunSeriesLookupResponse")]
	public class RunSeriesLookupResponse : IcsServiceResponse
	{
		private const string RootElementName = "RunSeriesLookupResponse";
		private const string SettingsXmlElementName = "Value";

		[XmlElement(SettingsXmlElementName)]
		public string Value { set; get; }

		public static RunSeriesLookupResponse CancelledSeriesLookupResponse()
		{
			return new RunSeriesLookupResponse { Status = IcsServiceStatus.Cancel };
		}

		public static RunSeriesLookupResponse FailedSeriesLookupResponse()
		{
			return new RunSeriesLookupResponse { Status = IcsServiceStatus.Failure };
		}
	}
}
