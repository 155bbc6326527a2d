/*
 * Reply to a template listing, holding directories and template headers from the Directories and
 * Templates XML arrays. Unset arrays read as empty rather than null.
 */
using BelreVo.Platform.Application.ICS.IO;
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
	[XmlRoot]
	public class ListResponse : IcsServiceResponse
	{
		private OnlineDirectory[] directories;
		private TemplateHeader[] templates;

	    [XmlArrayItem("Directory")]
	    [XmlArray("Directories")]
		public OnlineDirectory[] Directories
		{
			get
			{
			    return directories ?? new OnlineDirectory[0];
			}
			set { directories = value; }
		}

		[XmlArray("Templates")]
		[XmlArrayItem("Template")]
		public TemplateHeader[] Templates
		{
			get
			{
			    return templates ?? new TemplateHeader[0];
			}
			set { templates = value; }
		}
	}
}
