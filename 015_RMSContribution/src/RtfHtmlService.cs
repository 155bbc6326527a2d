using System.IO;

namespace RMSContribution
{
	/// <summary>
	/// Converts the editor's RTF to HTML for upload: the HTML, and the images the text holds, are
	/// written to WorkDir.
	/// </summary>
	public class RtfHtmlService
	{
		public string WorkDir { get; set; }

		public string Convert(string rtfText)
		{
			Directory.CreateDirectory(WorkDir);
			return new RtfToHtmlConverter(WorkDir + "\\").ConvertRtfToHtml(rtfText);
		}
	}
}
