/*
 * Turns an HTML fragment into clipboard HTML text whose header holds correct byte offsets.
 */
namespace BelreVo.Platform.Browser
{
	public class ClipboardHtmlFormatter : HtmlFormatter
	{
		public string Format(string html)
		{
			ClipboardHtmlFormatComponents template = new ClipboardHtmlFormatComponents(html);
			// Braces are doubled so that string.Format keeps them literal. Formatting collapses
			// them again, so the result matches the offsets measured on the unescaped copy.
			string template2 = new ClipboardHtmlFormatComponents(html.Replace("{", "{{").Replace("}", "}}")).GetTemplate();
			ClipboardHtmlFormatOffsets clipboardHtmlFormatOffsets = template.ComputeByteOffsets();
			return string.Format(template2, clipboardHtmlFormatOffsets.StartHtmlByteOffset, clipboardHtmlFormatOffsets.EndHtmlByteOffset, clipboardHtmlFormatOffsets.StartFragmentByteOffset, clipboardHtmlFormatOffsets.EndFragmentByteOffset);
		}
	}
}
