/*
 * Implements a typeahead combo box whose chosen value is kept in a read-only ActiveItem, separate
 * from the list's SelectedItem. Text typed into the inherited editable text box becomes the active
 * item as an UnknownTypeaheadItem. A list entry becomes active on Enter when
 * EnterActivatesSelectedItem allows it, or through PromoteToActiveItem with its container. Each
 * change of ActiveItem rewrites the text from ItemStringFormatConverter for dataset items, with
 * the attached Search switched off during the write, and then raises the bubbling
 * ActiveItemChanged event. Focus and mouse handlers keep the editable text fully selected, so the
 * next keystroke replaces it.
 */
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using BelreVo.Platform.Presentation.Typeahead;
using MouseButtonEventArgs = System.Windows.Input.MouseButtonEventArgs;

namespace BelreVo.Platform.Presentation
{
    #region BelreVoTypeaheadWidget

    public class BelreVoTypeaheadWidget : TypeaheadControl
    {
        #region Fields

        public static readonly DependencyProperty SettingsProperty;

        /// <summary>
        /// Writing ActiveItem needs this key, so only this class and its subclasses can change the
        /// value, through SetActiveItem; ActiveItemProperty is the public read-only face of the
        /// same property.
        /// </summary>
        private static readonly DependencyPropertyKey ActiveItemPropertyKey;
        public static readonly DependencyProperty ActiveItemProperty;
        public static readonly DependencyProperty ItemStringFormatConverterProperty;
        public static readonly DependencyProperty SearchProperty;
        public static readonly RoutedEvent ActiveItemChangedEvent;

        /// <summary>
        /// Set when keyboard focus enters while the mouse is over the text box; the next
        /// left-button release in the widget selects all text and clears the flag.
        /// </summary>
        private bool _selectAllNextMouseLeftButtonUp;
        /// <summary>
        /// Becomes true on every selection change and is reset when Enter promotes the selected
        /// item, so a second Enter without moving the selection promotes the typed text instead.
        /// </summary>
        private bool _allowSelectedItemPromotion;

        /// <summary>
        /// When false, Enter never promotes the list selection and always falls back to the typed
        /// text.
        /// </summary>
        internal bool EnterActivatesSelectedItem;

        #endregion Fields

        #region BelreVoTypeaheadWidget - Static Constructor

        static BelreVoTypeaheadWidget()
        {
            SettingsProperty = DependencyProperty.Register(nameof(Settings), typeof(BelreVoTypeaheadWidgetSettings), typeof(BelreVoTypeaheadWidget),
                    new FrameworkPropertyMetadata());
            ActiveItemPropertyKey = DependencyProperty.RegisterReadOnly(nameof(ActiveItem), typeof(object), typeof(BelreVoTypeaheadWidget),
                    new FrameworkPropertyMetadata(OnActiveItemChanged));
            ActiveItemProperty = ActiveItemPropertyKey.DependencyProperty;

            // The default converter is created once for the registration and shared by every
            // instance that does not set its own.
            ItemStringFormatConverterProperty = DependencyProperty.Register(nameof(ItemStringFormatConverter), typeof(IValueConverter), typeof(BelreVoTypeaheadWidget),
                    new FrameworkPropertyMetadata(new DefaultDataSetItemToStringConverter()));
            SearchProperty = DependencyProperty.Register("Search", typeof(BelreVoTypeaheadSearch), typeof(BelreVoTypeaheadWidget),
                    new FrameworkPropertyMetadata(OnSearchChanged));
            ActiveItemChangedEvent = EventManager.RegisterRoutedEvent("ActiveItemChanged", RoutingStrategy.Bubble, typeof(ActiveItemChangedEventHandler), typeof(BelreVoTypeaheadWidget));
            DefaultStyleKeyProperty.OverrideMetadata(typeof(BelreVoTypeaheadWidget), new FrameworkPropertyMetadata(typeof(BelreVoTypeaheadWidget)));
            // The widget itself is not a tab stop; focus lands on template parts such as the
            // editable text box.
            FocusableProperty.OverrideMetadata(typeof(BelreVoTypeaheadWidget), new FrameworkPropertyMetadata(false));
            // Continue lets arrow, Tab and Ctrl+Tab navigation pass through the widget's parts and
            // on to the next element.
            KeyboardNavigation.DirectionalNavigationProperty.OverrideMetadata(typeof(BelreVoTypeaheadWidget),
                new FrameworkPropertyMetadata(KeyboardNavigationMode.Continue));
            KeyboardNavigation.TabNavigationProperty.OverrideMetadata(typeof(BelreVoTypeaheadWidget),
                new FrameworkPropertyMetadata(KeyboardNavigationMode.Continue));
            KeyboardNavigation.ControlTabNavigationProperty.OverrideMetadata(typeof(BelreVoTypeaheadWidget),
                new FrameworkPropertyMetadata(KeyboardNavigationMode.Continue));
            // The final true (handledEventsToo) keeps this handler running even after an inner
            // element such as the text box has marked the mouse-up handled.
            EventManager.RegisterClassHandler(typeof(BelreVoTypeaheadWidget), MouseLeftButtonUpEvent, new MouseButtonEventHandler(OnMouseLeftButtonUp), true);
        }

        #endregion BelreVoTypeaheadWidget - Static Constructor


        #region BelreVoTypeaheadWidget - Constructor

        public BelreVoTypeaheadWidget()
        {
            // Default formatter; the public setter can replace it later.
            DataSetItemFormatter = new IDWidgetDataSetItemFormatter();
        }

        #region BelreVoTypeaheadWidget - Settings Property

        public BelreVoTypeaheadWidgetSettings Settings
        {
            get => (BelreVoTypeaheadWidgetSettings)GetValue(SettingsProperty);
            set => SetValue(SettingsProperty, value);
        }

        #endregion

        #region BelreVoTypeaheadWidget - ActiveItem Property

        public object ActiveItem => GetValue(ActiveItemProperty);

        /// <summary>
        /// Protected write path for the read-only ActiveItem; setting a value equal to the current
        /// one raises no change callback.
        /// </summary>
        protected void SetActiveItem(object value)
        {
            SetValue(ActiveItemPropertyKey, value);
        }

        private static void OnActiveItemChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var source = (BelreVoTypeaheadWidget)d;
            source.OnActiveItemChanged(e.OldValue, source.ActiveItem);
        }

        /// <summary>
        /// Returns early, without raising ActiveItemChanged, when Search or the editable text box
        /// is missing, so changes made before both are in place reach no subscriber.
        /// </summary>
        protected virtual void OnActiveItemChanged(object oldActiveItem, object newActiveItem)
        {
            if (Search == null || EditableTextBoxPart == null)
            {
                return;
            }

            try
            {
                // The finally block re-enables the search on every path, including the path
                // for non-dataset items.
                Search.IsEnabled = false;

                // Take the active item and update the editable text part to use it. Non-dataset
                // items, such as UnknownTypeaheadItem, leave the text as typed; the finally still
                // runs, and the event is still raised below.
                if (newActiveItem is TypeaheadDataSetItem)
                {
                    if (ItemStringFormatConverter != null)
                    {
                        // The converter gets no target type or parameter; a result that is null or
                        // not a string leaves the typed text unchanged, but the text is still
                        // selected below.
                        var content = ItemStringFormatConverter.Convert(newActiveItem, null, null, CultureInfo.CurrentCulture) as string;
                        if (content != null)
                        {
                            EditableTextBoxPart.Text = content;
                        }
                    }
                    EditableTextBoxPart.SelectAll();
                }
            }
            finally
            {
                Search.IsEnabled = true;
            }

            // Raised only after Search has been re-enabled, so handlers see the search active
            // again.
            RaiseActiveItemChangedEvent(oldActiveItem, newActiveItem);
        }

        #endregion BelreVoTypeaheadWidget - ActiveItem Property

        #region BelreVoTypeaheadWidget - ItemStringFormatConverter Property

        public IValueConverter ItemStringFormatConverter
        {
            get => (IValueConverter)GetValue(ItemStringFormatConverterProperty);
            set => SetValue(ItemStringFormatConverterProperty, value);
        }

        #endregion

        #region BelreVoTypeaheadWidget - Search Property
        public BelreVoTypeaheadSearch Search
        {
            get => (BelreVoTypeaheadSearch)GetValue(SearchProperty);
            set => SetValue(SearchProperty, value);
        }

        private static void OnSearchChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var source = (BelreVoTypeaheadWidget)d;
            var oldSearch = (BelreVoTypeaheadSearch)e.OldValue;
            var newSearch = source.Search;

            source.OnSearchChanged(oldSearch, newSearch);
        }

        protected virtual void OnSearchChanged(BelreVoTypeaheadSearch oldSearch, BelreVoTypeaheadSearch newSearch)
        {

        }

        #endregion

        #region BelreVoTypeaheadWidget - Public Control Usage Methods

        /// <summary>
        /// Unlike SetText, leaves Search.IsEnabled untouched while the text changes.
        /// </summary>
        public virtual void SetTextAndQuerySearch(string text)
        {
            SetTextInternal(text);
        }

        /// <summary>
        /// With no Search attached the text is written directly; otherwise the search is switched
        /// off for the write and switched back on in finally, even if the write throws.
        /// </summary>
        public virtual void SetText(string text)
        {
            if (Search == null)
            {
                SetTextInternal(text);
                return;
            }
            
            try
            {
                Search.IsEnabled = false;

                SetTextInternal(text);
            }
            finally
            {
                Search.IsEnabled = true;
            }
        }

        /// <summary>
        /// Does nothing until the template has supplied the editable text box.
        /// </summary>
        private void SetTextInternal(string text)
        {
            if (EditableTextBoxPart == null)
            {
                return;
            }

            // A null text is written as an empty string.
            if (text == null)
            {
                EditableTextBoxPart.Text = "";
            }
            else
            {
                EditableTextBoxPart.Text = text;
            }
        }

        #endregion

        #region BelreVoTypeaheadWidget - ActiveItemChanged Event

        public event ActiveItemChangedEventHandler ActiveItemChanged
        {
            add => AddHandler(ActiveItemChangedEvent, value);
            remove => RemoveHandler(ActiveItemChangedEvent, value);
        }

        protected ActiveItemChangedEventArgs RaiseActiveItemChangedEvent(object oldItem, object newItem)
        {
            return RaiseActiveItemChangedEvent(this, oldItem, newItem);
        }

        /// <summary>
        /// Static, so the event can be raised on any target element; a null target yields null
        /// instead of args. The args are returned so callers can inspect them after routing, for
        /// example their Handled flag.
        /// </summary>
        internal static ActiveItemChangedEventArgs RaiseActiveItemChangedEvent(DependencyObject target, object oldItem, object newItem)
        {
            if (target == null)
                return null;

            var e = new ActiveItemChangedEventArgs(oldItem, newItem);
            e.RoutedEvent = ActiveItemChangedEvent;
            RoutedEventHelper.RaiseEvent(target, e);

            return e;
        }

        #endregion BelreVoTypeaheadWidget - ActiveItemChanged Event

        #endregion BelreVoTypeaheadWidget - Public Control Usage Methods

        #region BelreVoTypeaheadWidget - Public Methods

        public IDataSetItemFormatter DataSetItemFormatter { get; set; }

        /// <summary>
        /// Items that are already BelreVoTypeaheadWidgetItem are shown as they are; every other
        /// item gets a container from GetContainerForItemOverride.
        /// </summary>
        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is BelreVoTypeaheadWidgetItem;
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            // Each container is given this widget so it can refer back to it.
            return new BelreVoTypeaheadWidgetItem(this);
        }

        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnGotKeyboardFocus(e);

            // Select all text in the editable part when we gain keyboard focus
            // and our focus source wasn't one of our options, ie we got focus by Tab, etc.
            if (EditableTextBoxPart != null
                && !(e.OldFocus is BelreVoTypeaheadWidgetItem))
            {
                EditableTextBoxPart.SelectAll();

                // Marking the focus event handled stops it from bubbling further after the
                // select-all.
                e.Handled = true;
            }
        }

        protected override void OnIsKeyboardFocusWithinChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnIsKeyboardFocusWithinChanged(e);

            // The flag is armed only when focus arrives under the mouse, because a click into the
            // text box would otherwise end, on release, with just a caret at the click point
            // instead of all text selected.
            if ((bool)e.NewValue == true
                && EditableTextBoxPart != null
                && EditableTextBoxPart.IsMouseOver)
            {
                _selectAllNextMouseLeftButtonUp = true;
            }
        }

        static void OnMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            var source = sender as BelreVoTypeaheadWidget;

            if (source != null)
            {
                if (source._selectAllNextMouseLeftButtonUp
                    && source.EditableTextBoxPart != null)
                {
                    source.EditableTextBoxPart.SelectAll();
                }
                // Cleared on every release, armed or not, so one mouse-up never affects a later
                // click.
                source._selectAllNextMouseLeftButtonUp = false;
            }
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            // Set before the base call, so the flag is already true for anything the base
            // notifies.
            _allowSelectedItemPromotion = true;
            base.OnSelectionChanged(e);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            if (e.Key == Key.Return)
            {
                if (Search != null)
                {
                    Search.CancelCurrentSearch();
                }

                object activeItem = ActiveItem;
                // If we're hooking up to the Enter key to update our ActiveItem, then do that here
                // Otherwise, we rely on the editable part being promoted to the active item
                // by calling PromoteUnknownItemToActiveItem()
                object itemToPromote = null;
                
                // Example: with 'A' active, arrowing to 'B' arms the flag, so with
                // EnterActivatesSelectedItem set 'B' becomes active. A BlankItem selection, a
                // selection equal to the active item, no selection change since the last
                // promotion, or the option switched off all fall through to the typed text.
                if (!(SelectedItem is BlankItem) && SelectedItem != ActiveItem && _allowSelectedItemPromotion && EnterActivatesSelectedItem)
                {
                    itemToPromote = SelectedItem;
                    _allowSelectedItemPromotion = false;
                    if (activeItem != itemToPromote)
                    {
                        SetActiveItem(itemToPromote);
                    }
                }
                else
                {
                    PromoteUnknownItemToActiveItem();
                }

                // The drop-down closes whichever branch ran.
                IsDropDownOpen = false;

                // Put focus and set the selection to the editable part so we can hit enter repeatedly and not clear it out from underneath us
                if (EditableTextBoxPart != null)
                {
                    EditableTextBoxPart.Focus();
                    EditableTextBoxPart.SelectAll();
                }

                // Mark the key press as handled so it is not processed further
                e.Handled = true;
            }
        }

        /// <summary>
        /// Wraps the current text, even an empty string, in a new UnknownTypeaheadItem and makes it
        /// active; as it is not a dataset item, OnActiveItemChanged leaves the text as typed.
        /// Skipped entirely before the template supplies the text box.
        /// </summary>
        internal void PromoteUnknownItemToActiveItem()
        {
            if (EditableTextBoxPart != null)
            {
                object activeItem = ActiveItem;

                EditableTextBoxPart.SelectAll();

                var item = new UnknownTypeaheadItem(EditableTextBoxPart.Text);

                if (activeItem != item)
                {
                    SetActiveItem(item);
                }

                EditableTextBoxPart.SelectAll();
            }
            
        }

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            // The base call moves keyboard focus to the editable text box before the drop-down
            // state is set.
            base.OnItemsChanged(e);

            // Control should not drop down if it has one item, but that item is a blank item
            bool isDropDownOpen = Items != null && Items.Count > 0;
            // Example: Items = [BlankItem] keeps the drop-down closed, [BlankItem, X] or any
            // single non-blank item opens it, and an empty list closes it.
            if (Items.Count == 1 && Items[0] != null && Items[0] is BlankItem)
            {
                isDropDownOpen = false;
            }
            IsDropDownOpen = isDropDownOpen;
        }

        protected override void OnDropDownOpened(EventArgs e)
        {
            base.OnDropDownOpened(e);

            if (EditableTextBoxPart != null)
            {
                // Records the text as it stood when the list opened.
                fallBackText = EditableTextBoxPart.Text;
            }
        }
        /// <summary>
        /// Holds the text captured in OnDropDownOpened; starts empty and keeps its last value after
        /// the drop-down closes.
        /// </summary>
        internal string fallBackText = "";

        internal void PromoteToActiveItem(BelreVoTypeaheadWidgetItem container)
        {
            // Maps the container back to its data item; a null item or a BlankItem leaves
            // ActiveItem unchanged.
            object item = ItemContainerGenerator.ItemFromContainer(container);
            if (item != null
                && !(item is BlankItem))
            {
                #pragma warning disable 168
                object oldActiveItem = ActiveItem;
                #pragma warning restore 168

                object newActiveItem = item;

                SetActiveItem(newActiveItem);
            }
        }

        #endregion BelreVoTypeaheadWidget - Public Methods
    }

    #endregion
}
