/*
 * Reply to FetchFiles, filled either by XML deserialization of a Files/File list or from
 * workstation files read locally.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
	[Serializable]
	[XmlRoot]
	public class FetchFilesResponse : IcsServiceResponse, IWorkstationFileServiceResponse
	{
		private OnlineFile[] _files;

		[XmlArray("Files")]
		[XmlArrayItem("File")]
		public OnlineFile[] Files {
			get {
				return _files ?? (new OnlineFile[0]);
			}
			set { _files = value; }
		}

		public bool ApplyWorkstationFileResponse(IDictionary<string, string> responses)
		{
			// Replaces any held files with one entry per pair, in enumeration order: the key
			// becomes the name and the value the data. It always reports success.
			_files = new OnlineFile[responses.Count];
			int i = 0;
			foreach (KeyValuePair<string, string> kv in responses)
			{
				_files[i] = new OnlineFile { FileName = kv.Key, FileData = kv.Value };
				i++;
			}
			return true;
		}
	}
}
