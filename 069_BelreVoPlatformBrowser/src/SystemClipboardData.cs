/*
 * Collects formats in a WPF DataObject and publishes it to the system clipboard in one call.
 * ResetData starts a fresh object so that earlier formats do not carry over.
 */
using System.Windows;
namespace BelreVo.Platform.Browser
{
	public class SystemClipboardData : ClipboardData
	{
		private DataObject clipboardDataObject = new DataObject();
		public void SetData(string format, object data)
		{
			clipboardDataObject.SetData(format, data);
		}
		public void SaveToClipboard()
		{
			System.Windows.Clipboard.SetDataObject(clipboardDataObject);
		}
		public void ResetData()
		{
			clipboardDataObject = new DataObject();
		}
	}
}
