/*
 * Wraps a HotkeyCommand as a menu item, reading its title, command and hotkey text on each get, so
 * the item shows the command's current values.
 */
using BelreVo.SDM.WPF.Utilities;
using System.Windows.Input;
namespace BelreVo.SDM.WPF.ViewModels.ContextMenu
{
    public class QuickActionContextMenuItem : ContextMenuItemViewModel
    {
        private readonly HotkeyCommand _hotkeyCommand;

        public QuickActionContextMenuItem(ContextMenuViewModel menu, HotkeyCommand hotkeyCommand) :
            base(menu)
        {
            _hotkeyCommand = hotkeyCommand;
        }

        public override string Title
        {
            get { return _hotkeyCommand.Title; }
        }

        /// <summary>
        /// Hands out the hotkey's own command, so running it skips the logging wrapper of the
        /// generic item base.
        /// </summary>
        public override ICommand Command
        {
            get { return _hotkeyCommand.Command; }
        }

        public string HotkeyDescription
        {
            get { return _hotkeyCommand.HotkeyDescription; }
        }
    }
}
