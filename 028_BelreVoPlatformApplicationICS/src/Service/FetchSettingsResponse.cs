/*
 * Reply to FetchSettings. The settings arrive as one JSON string in the JsonSettings element.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
	[Serializable]
	[XmlRoot("FetchSettingsResponse")]
	public class FetchSettingsResponse : IcsServiceResponse
	{
		private const string RootElementName = "FetchSettingsResponse";
        private const string SettingsXmlElementName = "JsonSettings";

        [XmlElement(SettingsXmlElementName)]
		public string JsonSettings { set; get; }
    }
}
