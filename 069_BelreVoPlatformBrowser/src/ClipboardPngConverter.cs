/*
 * Decodes a base64 string into image bytes and loads them as a Bitmap; invalid base64 makes
 * Convert throw a FormatException.
 */
using System;
using System.Drawing;
using System.IO;
namespace BelreVo.Platform.Browser
{
	public class ClipboardPngConverter : PngConverter
	{
		public Bitmap FromBase64String(string data)
		{
			MemoryStream stream = new MemoryStream(Convert.FromBase64String(data));
			return new Bitmap(stream);
		}
	}
}
