/*
 * Writes an HTML fragment to the pending clipboard data under the HTML format, after the formatter
 * wraps it with the header and markers that format expects.
 */
namespace BelreVo.Platform.Browser
{
	public class HtmlClipboardDataWriter : ClipboardDataWriter
	{
		private readonly HtmlFormatter htmlFormatter;

		private readonly ClipboardData clipboardData;
		public HtmlClipboardDataWriter(ClipboardData data, HtmlFormatter formatter)
		{
			clipboardData = data;
			htmlFormatter = formatter;
		}
		public void Write(string htmlData)
		{
			string format = htmlFormatter.Format(htmlData);
			clipboardData.SetData(System.Windows.DataFormats.Html, format);
		}
	}
}
