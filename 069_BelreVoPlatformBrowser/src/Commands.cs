/*
 * Declares three WPF routed commands owned by this class, for force reload, stop and the
 * inspector, for command bindings to handle. The inspector command's name is "Inspector".
 */
using System.Windows.Input;
namespace BelreVo.Platform.Browser
{
	public class Commands
	{
		public static RoutedCommand ForceReload = new RoutedCommand("ForceReload", typeof(Commands));
		public static RoutedCommand Stop = new RoutedCommand("Stop", typeof(Commands));
		public static RoutedCommand LaunchInspector = new RoutedCommand("Inspector", typeof(Commands));
	}
}
