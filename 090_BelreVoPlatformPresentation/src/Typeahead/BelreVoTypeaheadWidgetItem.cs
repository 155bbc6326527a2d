/*
 * Provides the item container for rows in the typeahead drop-down and relays mouse and keyboard
 * activity on a row back to its owning BelreVoTypeaheadWidget. Hovering with the left button down
 * or pressing on a row copies the row's text into the widget. Releasing the button promotes the
 * row through PromoteToActiveItem. Each item keeps the widget passed at construction and reads or
 * writes its SelectedIndex, SelectedItem, text and EnterActivatesSelectedItem flag, so that widget
 * must be set before any of these events arrive.
 */
namespace BelreVo.Platform.Presentation.Typeahead {
    using System;
    using System.Text;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    public class BelreVoTypeaheadWidgetItem : ComboBoxItem {
        private BelreVoTypeaheadWidget _widget;

        /// <summary>
        /// Class handlers run for every instance before instance handlers, so both hooks apply to
        /// all items without subscribing per item.
        /// </summary>
        static BelreVoTypeaheadWidgetItem() {
            EventManager.RegisterClassHandler(typeof(BelreVoTypeaheadWidgetItem),
                                              FrameworkElement.RequestBringIntoViewEvent,
                                              new RoutedEventHandler(OnRequestBringIntoView));
            EventManager.RegisterClassHandler(typeof(BelreVoTypeaheadWidgetItem),
                                              UIElement.GotKeyboardFocusEvent,
                                              new KeyboardFocusChangedEventHandler(OnGotKeyboardFocus));
        }

        public BelreVoTypeaheadWidgetItem(BelreVoTypeaheadWidget widget) {
            _widget = widget;
        }

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e) {
            base.OnMouseLeftButtonUp(e);
            _widget.PromoteToActiveItem(this);
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e) {
            base.OnMouseLeftButtonDown(e);
            ShowInEditableTextBox();
        }

        protected override void OnMouseEnter(MouseEventArgs e) {
            base.OnMouseEnter(e);
            // Mouse hover clears the flag that OnGotKeyboardFocus sets to true.
            _widget.EnterActivatesSelectedItem = false;

            if (e.LeftButton == MouseButtonState.Pressed) {
                ShowInEditableTextBox();
                e.Handled = true;
            }
        }

        protected override void OnMouseLeave(MouseEventArgs e) {
            base.OnMouseLeave(e);

            if (e.MouseDevice.LeftButton == MouseButtonState.Pressed)
                _widget.SetText(_widget.fallBackText);

            // Setting -1 first makes the change to 0 register even when 0 was already selected, so
            // leaving a row always resets the selection to the first item.
            _widget.SelectedIndex = -1;
            _widget.SelectedIndex = 0;

            e.Handled = true;
        }

        private static void OnRequestBringIntoView(object sender, RoutedEventArgs e) {
            var sendingItem = (BelreVoTypeaheadWidgetItem)sender;
            var firstItemContainer = sendingItem._widget.ItemContainerGenerator.ContainerFromIndex(0);

            // Only a request whose original source is the first container is marked handled;
            // requests from other rows keep routing.
            if (firstItemContainer != null && firstItemContainer == e.OriginalSource) {
                e.Handled = true;
            }
        }

        private void ShowInEditableTextBox() {
            var dataItem = _widget.ItemContainerGenerator.ItemFromContainer(this) as TypeaheadDataSetItem;

            if (!(dataItem is BlankItem)) {
                _widget.Template.FindName("PART_EditableTextBox", _widget);
                _widget.SetText(_widget.ItemStringFormatConverter.Convert(dataItem, null, null, System.Globalization.CultureInfo.CurrentCulture) as string);
            }
        }

        private static void OnGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e) {
            var item = sender as BelreVoTypeaheadWidgetItem;

            if (item == null)
                return;
            var widget = item._widget;

            widget.EnterActivatesSelectedItem = true;

            var data = widget.ItemContainerGenerator.ItemFromContainer(item);
            if (data != null)
                widget.SelectedItem = data;
        }
    }
}
