/*
 * Hosts ShortcutManagerControl as the application's root visual and defers the control's
 * drag-and-drop setup until after Load. CreateRootVisual must run before Load, because the
 * deferred action uses Control.
 */
#region

using System.Threading;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;
using BelreVo.Platform.ApplicationInterface;

#endregion

namespace ShortcutManager
{
	public class ShortcutManagerApplication : WpfComponentApplication
	{
		public ShortcutManagerControl Control { get; private set; }


		protected override Visual CreateRootVisual()
		{
			Control = new ShortcutManagerControl(this);
			PropertyChanged += (s, e) => HandlePropertyChanged(e.PropertyName);
			return Control;
		}


		public override void Load()
		{
			ThreadStart setupControl = () =>
			{
				Control.SetupDragDropEvents(State);
			};

			// Queued on the current dispatcher, so setup, which reads State and fills the shortcut
			// list, runs after Load returns.
			Dispatcher.CurrentDispatcher.BeginInvoke(setupControl);
		}


		private void HandlePropertyChanged(string name)
		{
		}
	}
}
