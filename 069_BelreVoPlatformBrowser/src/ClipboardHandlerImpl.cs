/*
 * Rebuilds the clipboard contents from a map of format names to string payloads. The pending data
 * is reset, each entry is written by a writer chosen from its key, and the whole result is stored
 * with one save.
 */
using System.Collections.Generic;
namespace BelreVo.Platform.Browser
{
	public class ClipboardHandlerImpl : ClipboardHandler
	{
		private readonly ClipboardData clipboardData;
		public ClipboardHandlerImpl(ClipboardData clipboardData)
		{
			this.clipboardData = clipboardData;
		}
		public void SetClipboardData(Dictionary<string, object> attributes)
		{
			clipboardData.ResetData();
			foreach (KeyValuePair<string, object> attribute in attributes)
			{
				ClipboardDataWriter clipboardDataWriter = CreateFormatWriter(attribute.Key, clipboardData);
				// Each value must be a string; any other type makes this cast throw before
				// anything is saved.
				string data = (string)attribute.Value;
				clipboardDataWriter.Write(data);
			}
			clipboardData.SaveToClipboard();
		}

		/// <summary>
		/// Virtual, so a subclass can replace the factory lookup with its own writers.
		/// </summary>
		protected virtual ClipboardDataWriter CreateFormatWriter(string attribute, ClipboardData data)
		{
			return ClipboardDataWriterFactory.Create(attribute, data);
		}
	}
}
