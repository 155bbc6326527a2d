/*
 * Request for FetchTemplateWithFallBack that names a template file and a working file by volume,
 * directory, name and signature. The workstation file name is fixed once in the constructor, so
 * later changes to the path infos do not alter it.
 */
using BelreVo.Platform.Application.ICS.IO;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
	public class FetchTemplateRequest : IcsServiceRequest, IWorkstationFileServiceRequest
	{
		private string _workstationFileName = string.Empty;

		public FetchTemplateRequest(FilePathInfo fileInfo, FilePathInfo workingPathInfo)
		{
			GuiFilePathInfo = fileInfo;
			WorkingPathInfo = workingPathInfo;
			SetWorkstationFileName();
		}

		public override string Function => "FetchTemplateWithFallBack";

		public FilePathInfo GuiFilePathInfo { get; private set; }

		public FilePathInfo WorkingPathInfo { get; private set; }

		/// <summary>
		/// A template whose path prints as empty is refused. The protocol then returns a Cancel
		/// reply without calling the service.
		/// </summary>
		public override bool IsExecutable()
		{
			return !string.IsNullOrEmpty(GuiFilePathInfo.ToString());
		}

		public IEnumerable<string> WorkstationFileNames => new List<string> { _workstationFileName };

		public override IDictionary<string, string> Arguments
		{
			get
			{
				var args = new Dictionary<string, string>
				{
					{"DIRECTORY", GuiFilePathInfo.Volume + GuiFilePathInfo.Directory},
					{"FILE", GuiFilePathInfo.Name},
					{"SIGNATURE", GuiFilePathInfo.Signature},
					{"WORKING_DIRECTORY", WorkingPathInfo.Volume + GuiFilePathInfo.Directory},
					{"WORKING_FILE", WorkingPathInfo.Name},
					{"WORKING_SIGNATURE", WorkingPathInfo.Signature},
				};
				return args;
			}
		}

		private void SetWorkstationFileName()
		{
			// Only a template in the BelreVo or ICS charts directory at a volume root gets a local
			// name, its name plus .ICS_CHART. Otherwise the single listed name is empty.
			if (GuiPath.IsInBelreVoOrIcsChartsDirectory(GuiFilePathInfo) && GuiPath.IsAtRootOfVolume(GuiFilePathInfo))
			{
				_workstationFileName = GuiFilePathInfo.Name + ".ICS_CHART";
			}
			else
			{
				_workstationFileName = string.Empty;
			}
		}
	}
}
