/*
 * Writer that discards its data; the factory returns it for custom and unknown formats.
 */
namespace BelreVo.Platform.Browser
{
	public class NullClipboardDataWriter : ClipboardDataWriter
	{
		public void Write(string data)
		{
		}
	}
}
