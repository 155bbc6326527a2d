/*
 * Reply listing all documents: directories, charts and chartlists, each read from its own XML
 * array. Every getter returns an empty array when nothing was set or deserialized, so callers can
 * enumerate without null checks.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
	[XmlRoot]
	public class ListAllDocResponse : IcsServiceResponse
	{
		OnlineDirectory[] directories;
		TemplateHeader[] charts;
		TemplateHeader[] chartlists;


		[XmlArray("Directories")]
		[XmlArrayItem("Directory")]
		public OnlineDirectory[] Directories
		{
			get
			{
				return directories ?? (new OnlineDirectory[0]);
			}
			set { directories = value; }
		}

		[XmlArray("Charts")]
		[XmlArrayItem("Chart")]
		public TemplateHeader[] Charts
		{
			get
			{
				return charts ?? (new TemplateHeader[0]);
			}
			set { charts = value; }
		}

		[XmlArray("Chartlists")]
		[XmlArrayItem("Chartlist")]
		public TemplateHeader[] Chartlists
		{
			get
			{
				return chartlists ?? (new TemplateHeader[0]);
			}
			set { chartlists = value; }
		}

	}
}
