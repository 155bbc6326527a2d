/*
 * Reply to SaveAppDocString, carrying only the base status and message.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
	[XmlRoot("SaveAppDocStringResponse")]
	public class SaveAppDocStringResponse : IcsServiceResponse
	{
        private const string RootElementName = "SaveAppDocStringResponse";
    }
}
