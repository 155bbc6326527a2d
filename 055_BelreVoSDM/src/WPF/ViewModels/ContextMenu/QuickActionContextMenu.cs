/*
 * Turns a hotkey command collection into a quick-action menu, keeping the display order of the
 * source.
 */
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Utilities;
using EvtaTra.Utilities;

namespace BelreVo.SDM.WPF.ViewModels.ContextMenu
{
    public class QuickActionContextMenu : ContextMenuViewModel
    {
        public QuickActionContextMenu(HotkeyCommandCollection supportedCommands)
        {
            // Commands not flagged for this menu are dropped, while separators are always kept.
            foreach (object item in supportedCommands.DisplayCollection)
            {
                if (item is HotkeyCommand)
                {
                    var command = item as HotkeyCommand;
                    if (command.ShouldAppearInQuickActionMenu)
                        Add(new QuickActionContextMenuItem(this, command));
                }
                else if (item is HotkeyCommandSeperator)
                {
                    Add(new ContextMenuSeperator(this));
                }
                else
                {
                    // Unknown item types are logged and skipped rather than failing the whole
                    // menu.
                    Logger.LogWarning("Unsupported item type in Hot Key command collection: " + item.GetType().Name);
                }
            }
        }
    }
}
