/*
 * Reply to ReadGlobalCalendarDict, holding a string-to-string dictionary read from the Dictionary
 * element.
 */
using BelreVo.Platform.Application.ICS.General;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
	[Serializable]
	[XmlRoot]
	public class ReadGlobalCalendarDictResponse : IcsServiceResponse
	{
		[XmlElement("Dictionary")]
		public SerializableDictionary<string, string> CalendarDict { get; set; }
	}
}
