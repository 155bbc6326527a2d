/*
 * Creates a clipboard handler that writes to the system clipboard.
 */
namespace BelreVo.Platform.Browser
{
	public class ClipboardHandlerFactory
	{
		public static ClipboardHandler Create()
		{
			return new ClipboardHandlerImpl(new SystemClipboardData());
		}
	}
}
