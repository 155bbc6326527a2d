/*
 * Builds the clipboard HTML text for a fragment and computes the byte offsets its header must
 * carry. The header has Version, StartHTML, EndHTML, StartFragment and EndFragment fields, and it
 * is followed by an html/body wrapper with fragment markers. The header keeps format placeholders
 * so that ClipboardHtmlFormatter can fill in the offsets afterwards.
 */
using System;
using System.Text;
namespace BelreVo.Platform.Browser
{
	public class ClipboardHtmlFormatComponents
	{
		private readonly string template;
		public string UnformattedHeader { get; private set; }
		public string StartHtmlTags => "<html><body>" + Environment.NewLine;
		public string StartFragmentTag => "<!--StartFragment-->" + Environment.NewLine;
		public string EndFragmentTag => "<!--EndFragment-->" + Environment.NewLine;
		public string EndHtmlTags => "</body></html>";
		/// <summary>
		/// Each placeholder such as {0:D9} is 6 characters but formats to 9 digits, so the four
		/// fields grow the header by 4 × 3 = 12.
		/// </summary>
		public int SizeIncreaseDueToFormat => 12;
		public ClipboardHtmlFormatComponents(string html)
		{
			StringBuilder stringBuilder = new StringBuilder();
			stringBuilder.AppendLine("Version:0.9");
			stringBuilder.AppendLine("StartHTML:{0:D9}");
			stringBuilder.AppendLine("EndHTML:{1:D9}");
			stringBuilder.AppendLine("StartFragment:{2:D9}");
			stringBuilder.AppendLine("EndFragment:{3:d9}");
			UnformattedHeader = stringBuilder.ToString();
			template = UnformattedHeader + AssembleHtmlBody(html);
		}
		public ClipboardHtmlFormatOffsets ComputeByteOffsets()
		{
			// StartHTML is the header's character count plus 12, which works as a byte offset
			// because the header is ASCII. StartFragment points just past the html/body line, at
			// the StartFragment marker. EndHTML counts the UTF-8 bytes of the whole template, so
			// non-ASCII text is measured in bytes. EndFragment points back to the start of the
			// EndFragment marker.
			int num = UnformattedHeader.Length + SizeIncreaseDueToFormat;
			int startFragmentByteOffset = num + StartHtmlTags.Length;
			int num2 = Encoding.UTF8.GetByteCount(template) + SizeIncreaseDueToFormat;
			int endFragmentByteOffset = num2 - EndHtmlTags.Length - EndFragmentTag.Length;
			return new ClipboardHtmlFormatOffsets(num, num2, startFragmentByteOffset, endFragmentByteOffset);
		}
		public string GetTemplate()
		{
			return template;
		}

		private string AssembleHtmlBody(string html)
		{
			StringBuilder stringBuilder = new StringBuilder();
			stringBuilder.Append(StartHtmlTags);
			stringBuilder.Append(StartFragmentTag);
			stringBuilder.AppendLine(html);
			stringBuilder.Append(EndFragmentTag);
			stringBuilder.Append(EndHtmlTags);
			return stringBuilder.ToString();
		}
	}
}
