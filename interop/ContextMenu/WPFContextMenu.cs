// The program's context menu control (assembly ContextMenu), written from its callers: a WPF
// context menu that shows a menu model; closing it closes the model.
using System.Windows.Controls;
using Model = BelreVo.ContextMenuModel;

namespace BelreVo.ContextMenu
{
    public class WPFContextMenu : System.Windows.Controls.ContextMenu, BelreVo.Interop.MelsaTor.ContextMenu
    {
        private BelreVo.Interop.MelsaTor.Menu _shown;

        public WPFContextMenu()
        {
            Closed += (s, e) =>
            {
                var shown = _shown;
                _shown = null;
                shown?.Close();
            };
        }

        /// <summary>
        /// Replaces the entries with the model's and opens the menu.
        /// </summary>
        public void Show(BelreVo.Interop.MelsaTor.Menu MenuModel)
        {
            Items.Clear();
            AddEntries(this, (Model.Menu)MenuModel);
            _shown = MenuModel;
            IsOpen = true;
        }

        private static void AddEntries(ItemsControl target, Model.Menu model)
        {
            foreach (var entry in model.Items)
            {
                switch (entry)
                {
                    case Model.Button button:
                        var item = new MenuItem { Header = button.Caption, IsEnabled = button.Enabled };
                        item.Click += (s, e) => button.Click();
                        target.Items.Add(item);
                        break;
                    case Model.Menu submenu:
                        var parent = new MenuItem { Header = submenu.Caption };
                        AddEntries(parent, submenu);
                        target.Items.Add(parent);
                        break;
                    default:
                        target.Items.Add(new System.Windows.Controls.Separator());
                        break;
                }
            }
        }
    }
}
