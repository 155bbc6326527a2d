/*
 * Request for the FetchFiles function over a list of files. Each file becomes a numbered argument.
 * Files in the BelreVo or ICS charts directory at a volume root also get a workstation name, so
 * the protocol can try reading them locally first.
 */
using BelreVo.Platform.Application.ICS.IO;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
	public class FetchFilesRequest : IcsServiceRequest, IWorkstationFileServiceRequest
	{
		private const string FilenamePrefix = "FETCH_FILE_";

		public override string Function => "FetchFiles";

		public List<FilePathInfo> Filenames { get; set; }

		public override IDictionary<string, string> Arguments
		{
			get
			{
				IDictionary<string, string> arguments = new Dictionary<string, string>();
				{
					// Keys are numbered from zero in list order; for example, three files give
					// FETCH_FILE_0 to FETCH_FILE_2. Filenames must be set before this is read.
					for (int i = 0; i < Filenames.Count; ++i)
					{
						string key = string.Format("{0}{1}", FilenamePrefix, i);
						arguments[key] = Filenames[i].ToStringWithSignature();
					}
				}
				return arguments;
			}
		}

		public IEnumerable<string> WorkstationFileNames
		{
			get
			{
				var fileNames = new List<string>();
				foreach (var filename in Filenames)
				{
					if (GuiPath.IsInBelreVoOrIcsChartsDirectory(filename) && GuiPath.IsAtRootOfVolume(filename))
					{
						var fileName = filename.Name + filename.Signature;
						fileNames.Add(fileName);
					}
					else
					{
						// The empty entry keeps exactly one name per file, in Filenames order.
						fileNames.Add(string.Empty);
					}
				}
				return fileNames;
			}
		}
	}
}
