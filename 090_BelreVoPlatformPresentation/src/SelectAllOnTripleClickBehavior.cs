/*
 * Selects all of a TextBox's text on a third rapid click, using the tunneling PreviewMouseDown
 * event.
 */
using System.Windows.Interactivity;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.Platform.Presentation
{
    sealed class SelectAllOnTripleClickBehavior : Behavior<TextBox> 
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.PreviewMouseDown += tb_PreviewMouseDown;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            // Unsubscribing here keeps the detached behavior from still reacting to the TextBox.
            AssociatedObject.PreviewMouseDown -= tb_PreviewMouseDown;
        }

        void tb_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // ClickCount counts rapid consecutive clicks, so a fourth or later quick click also
            // selects everything.
            if (e.ClickCount >= 3)
            {
                AssociatedObject.SelectAll();
            }
        }
    }
}
