/*
 * Builds the clipboard script functions on top of the default clipboard handler.
 */
namespace BelreVo.Platform.Browser
{
	public class ClipboardFunctionsFactory
	{
		public static ClipboardFunctions Create()
		{
			return new ClipboardFunctions(ClipboardHandlerFactory.Create());
		}
	}
}
