/*
 * Stores the same string under both the Text and UnicodeText formats, so readers asking for either
 * format get the text.
 */
using System.Windows;
using System.Windows.Forms;
namespace BelreVo.Platform.Browser
{
	public class TextClipboardDataWriter : ClipboardDataWriter
	{
		private readonly ClipboardData clipboardData;
		public TextClipboardDataWriter(ClipboardData data)
		{
			clipboardData = data;
		}
		public void Write(string textData)
		{
			clipboardData.SetData(System.Windows.DataFormats.Text, textData);
			clipboardData.SetData(System.Windows.DataFormats.UnicodeText, textData);
		}
	}
}
