/*
 * A Menu with its own default style that wraps each item in a MultilinkMenuItem. It exposes
 * Hyperlink's Click routed event, so clicks on hyperlinks inside its items can be handled on the
 * Multilink itself.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace BelreVo.Platform.Presentation
{
    public class Multilink : Menu
    {
        /// <summary>
        /// AddOwner reuses the same event identity, so a Hyperlink.Click bubbling up from a child
        /// reaches handlers added through Click.
        /// </summary>
        public static readonly RoutedEvent ClickEvent =
            Hyperlink.ClickEvent.AddOwner(typeof(Multilink));

        static Multilink()
        {
            DefaultStyleKeyProperty.OverrideMetadata(
                typeof(Multilink),
                new FrameworkPropertyMetadata(typeof(Multilink)));
        }

        public event RoutedEventHandler Click
        {
            add { AddHandler(ClickEvent, value); }
            remove { RemoveHandler(ClickEvent, value); }
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            return new MultilinkMenuItem();
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is MultilinkMenuItem;
        }
    }
}
