/*
 * An editing text box inside a tree that focuses itself, selects its text and marks its tree item
 * as selected whenever it renders visible without focus. It also passes its text to EnterCommand
 * when it loses keyboard focus.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using EvtaTra.Utilities.ExtensionMethods;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class TreeViewTextBox : EnterToExecuteCommandTextBox
    {
        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            // Committing on focus loss means clicking elsewhere also submits the edit; if no
            // command is set, nothing happens.
            if (EnterCommand != null)
            {
                EnterCommand.Execute(Text);
            }
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);
            // The focus check keeps later renders from repeating the select-all once the box
            // already has focus.
            if (Visibility == Visibility.Visible && !IsFocused)
            {
                Focus();
                SelectAll();
                var treeViewItem = this.TryFindParent<TreeViewItem>();
                if (treeViewItem != null)
                {
                    treeViewItem.IsSelected = true;
                }
            }
        }
    }
}
