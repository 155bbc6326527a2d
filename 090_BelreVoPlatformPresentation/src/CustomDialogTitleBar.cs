/*
 * A templated title-bar control that carries a title and an icon as dependency properties and lets
 * the user drag its host window by pressing the left mouse button on it. The host is picked up in
 * OnApplyTemplate from TemplatedParent, so dragging works only when the bar sits in a Window's own
 * template; anywhere else the stored window stays null and presses do nothing.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace BelreVo.Platform.Presentation
{
    internal class CustomDialogTitleBar : Control
    {
        public string Title
        {
            get => (string) GetValue(TitleProperty);
            set => SetValue(TitleProperty, value);
        }

        public ImageSource Icon
        {
            get => (ImageSource) GetValue(IconProperty);
            set => SetValue(IconProperty, value);
        }

        #region TitleProperty

        public static readonly DependencyProperty TitleProperty = DependencyProperty.Register(
            "Title",
            typeof(string),
            typeof(CustomDialogTitleBar),
            new PropertyMetadata(null));

        #endregion TitleProperty

        #region IconProperty

        public static readonly DependencyProperty IconProperty = DependencyProperty.Register(
            "Icon",
            typeof(ImageSource),
            typeof(CustomDialogTitleBar),
            new PropertyMetadata(null));

        #endregion IconProperty

        private Window window;

        public CustomDialogTitleBar()
        {
            MouseLeftButtonDown += (s, e) => DragWindow(e);
        }

        private void DragWindow(MouseButtonEventArgs eventArgs)
        {
            // DragMove throws unless the left button is down, so the button state is checked again
            // before calling it.
            if (window != null && eventArgs.LeftButton == MouseButtonState.Pressed)
            {
                window.DragMove();
            }
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            window = TemplatedParent as Window;
        }
    }
}
