/*
 * One file in a FetchFiles reply: its name and its data as a string.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
	[Serializable]
	public class OnlineFile
	{
		[XmlElement]
		public string FileName { get; set; }

		[XmlElement]
		public string FileData { get; set; }
	}
}
