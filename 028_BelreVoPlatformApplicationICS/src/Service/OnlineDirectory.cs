/*
 * Directory entry from a listing reply, holding a name and a GUI path string that FolderPath
 * parses on each read.
 */
using System;
using System.Xml.Serialization;
using System.Xml;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
	public class OnlineDirectory
	{
		[XmlElement]
		public string Name { get; set; }

		[XmlElement]
		public string GuiPath { get; set; }

		public FilePathInfo FolderPath
		{
			get
			{
				FilePathInfo filePathInfo;
				// The namespace is written out because the GuiPath property hides the GuiPath
				// class here. An unparseable path yields FilePathInfo.Empty.
				if (global::BelreVo.Platform.Application.ICS.IO.GuiPath.TryParseFilePathInfo(GuiPath, out filePathInfo))
				{
					return filePathInfo;
				}
				return FilePathInfo.Empty;
			}

		}
	}
}
