using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// A text that is edited where it stands (renaming a tab or a chart-list item): read-only
    /// until Edit, which selects the text for typing; Enter or leaving the box ends the edit.
    /// </summary>
    public class InPlaceTextEditor : TextBox
    {
        public InPlaceTextEditor()
        {
            IsReadOnly = true;
        }

        public void Edit()
        {
            IsReadOnly = false;
            Focus();
            SelectAll();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                IsReadOnly = true;
            }
            base.OnKeyDown(e);
        }

        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            IsReadOnly = true;
            base.OnLostKeyboardFocus(e);
        }
    }
}
