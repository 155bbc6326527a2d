/*
 * Template or chartlist entry from a listing reply, holding its location, signature and
 * descriptive fields as XML strings.
 */
using System;
using System.Xml.Serialization;
using System.Xml;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Service
{
	[Serializable]
	public class TemplateHeader
	{
		[XmlElement]
		public string Directory { get; set; }

		[XmlElement]
		public string FileName { get; set; }

		[XmlElement]
		public string FileSignature { get; set; }

		[XmlElement]
		public string Description { get; set; }

		[XmlElement]
		public string LastModified { get; set; }

		[XmlElement]
		public string Creator { get; set; }

		public FilePathInfo FilePath
		{
			get
			{
				FilePathInfo filePath;
				// Leading dots are trimmed and exactly one is added, so signatures abc and .abc
				// both become .abc. A null FileSignature throws at TrimStart.
				GuiPath.TryParseFilePathInfo(Directory + FileName, "." + FileSignature.TrimStart(new char[] { '.' }), out filePath);
				return filePath;
			}
		}
	}

}
