/*
 * Maps a clipboard attribute name, compared in lower case, to the writer for that format. Text,
 * base64png and html get real writers, while custom and any unknown name get a writer that ignores
 * its data.
 */
namespace BelreVo.Platform.Browser
{
	public class ClipboardDataWriterFactory
	{
		public static ClipboardDataWriter Create(string attribute, ClipboardData data)
		{
			switch (attribute.ToLower())
			{
			case "text":
				return new TextClipboardDataWriter(data);
			case "base64png":
				return new PngClipboardDataWriter(data, new ClipboardPngConverter());
			case "html":
				return new HtmlClipboardDataWriter(data, new ClipboardHtmlFormatter());
			case "custom":
			default:
				return new NullClipboardDataWriter();
			}
		}
	}
}
