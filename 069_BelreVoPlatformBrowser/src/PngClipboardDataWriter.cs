/*
 * Decodes base64 PNG text into a Bitmap through the converter. It stores the Bitmap in the pending
 * clipboard data under the data format named after the Bitmap type's full name.
 */
using System.Drawing;
using System.Windows;
using System.Windows.Forms;

namespace BelreVo.Platform.Browser
{
	public class PngClipboardDataWriter : ClipboardDataWriter
	{
		private readonly ClipboardData clipboardData;
		private readonly PngConverter pngConverter;
		public PngClipboardDataWriter(ClipboardData data, PngConverter converter)
		{
			clipboardData = data;
			pngConverter = converter;
		}
		public void Write(string pngData)
		{
			Bitmap data = pngConverter.FromBase64String(pngData);
			DataFormat dataFormat = System.Windows.DataFormats.GetDataFormat(typeof(Bitmap).FullName);
			clipboardData.SetData(dataFormat.Name, data);
		}
	}
}
