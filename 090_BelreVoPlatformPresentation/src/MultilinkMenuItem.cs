using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Automation.Provider;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// A menu item whose click passes to the single Hyperlink in its content, and whose enabled
    /// state can follow that link.
    /// </summary>
    public class MultilinkMenuItem : MenuItem
    {
        private bool _wasPreviouslyLinkedToChild;

        /// <summary>
        /// Private; bound in the constructor to the nearest MenuItem ancestor so OnMouseUp can
        /// close that submenu.
        /// </summary>
        private static readonly DependencyProperty ParentMenuItemProperty =
            DependencyProperty.Register("ParentMenuItem", typeof(MenuItem), typeof(MultilinkMenuItem),
                new PropertyMetadata(null));

        public static readonly DependencyProperty InvokeChildWhenClickedProperty =
            DependencyProperty.Register("InvokeChildWhenClicked", typeof(bool), typeof(MultilinkMenuItem),
                new PropertyMetadata(true));

        public static readonly DependencyProperty CloseMenuWhenChildIsClickedProperty =
            DependencyProperty.Register("CloseMenuWhenChildIsClicked", typeof(bool), typeof(MultilinkMenuItem),
                new PropertyMetadata(true));

        public static readonly DependencyProperty DisableWhenChildIsDisabledProperty =
            DependencyProperty.Register("DisableWhenChildIsDisabled", typeof(bool), typeof(MultilinkMenuItem),
                new FrameworkPropertyMetadata(true,
                    FrameworkPropertyMetadataOptions.AffectsRender));

        public MultilinkMenuItem()
        {
            Loaded += OnMultilinkMenuItemLoaded;
            // Ancestor level 1 skips this item itself; the value is null while the item has no
            // MenuItem ancestor.
            this.SetBinding(ParentMenuItemProperty, new Binding
            {
                RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor, typeof(MenuItem), 1),
                Mode = BindingMode.OneWay
            });
        }

        private MenuItem ParentMenuItem
        {
            get { return (MenuItem) GetValue(ParentMenuItemProperty); }
            set { SetValue(ParentMenuItemProperty, value); }
        }

        /// <summary>
        /// If true, causes the item to appear as a simple menu item that will trigger a child menu item when clicked
        /// </summary>
        public bool InvokeChildWhenClicked
        {
            get { return (bool) GetValue(InvokeChildWhenClickedProperty); }
            set { SetValue(InvokeChildWhenClickedProperty, value); }
        }

        /// <summary>
        /// When clicked, should the parent of this object be closed
        /// </summary>
        public bool CloseMenuWhenChildIsClicked
        {
            get { return (bool) GetValue(CloseMenuWhenChildIsClickedProperty); }
            set { SetValue(CloseMenuWhenChildIsClickedProperty, value); }
        }

        /// <summary>
        /// If true, causes the menu item to be disabled if the child is disabled
        /// </summary>
        public bool DisableWhenChildIsDisabled
        {
            get { return (bool) GetValue(DisableWhenChildIsDisabledProperty); }
            set { SetValue(DisableWhenChildIsDisabledProperty, value); }
        }

        static MultilinkMenuItem()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MultilinkMenuItem),
                new FrameworkPropertyMetadata(typeof(MultilinkMenuItem)));
        }

        /// <summary>
        /// Generated child containers are also of this type, so nested items get the same click
        /// forwarding.
        /// </summary>
        protected override DependencyObject GetContainerForItemOverride()
        {
            return new MultilinkMenuItem();
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is MultilinkMenuItem;
        }

        /// <summary>
        /// Clicks directly on the link are left to the link; clicks elsewhere on the item invoke it
        /// through its automation peer.
        /// </summary>
        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            ActOnInnerHyperlinks(hyperlinks =>
            {
                if (InvokeChildWhenClicked)
                {
                    // tool items will only ever have 1 hyperlink
                    if (hyperlinks.Count() > 1)
                        return;

                    var link = hyperlinks.FirstOrDefault();

                    if (link != null)
                    {
                        // The link has already handled a click made right on it; invoking again
                        // would fire it twice.
                        if (!link.IsMouseDirectlyOver)
                        {
                            // With no parent MenuItem there is no submenu to close, but the click
                            // is still forwarded.

                            // The submenu is closed before the link runs, so any window the link
                            // opens is not under an open menu.
                            if (CloseMenuWhenChildIsClicked && ParentMenuItem != null)
                                ParentMenuItem.IsSubmenuOpen = false;

                            var peer = new HyperlinkAutomationPeer(link);
                            var invokableLink = peer.GetPattern(PatternInterface.Invoke) as IInvokeProvider;
                            if (invokableLink != null)
                            {
                                // use the automation peer 
                                invokableLink.Invoke();
                            }
                        }
                    }
                }
            });

            // The base preview handler is called here, not base.OnMouseUp.
            base.OnPreviewMouseUp(e);
        }

        /// <summary>
        /// Collects the Hyperlinks inside TextBlocks in the visual tree; does nothing while this
        /// item is disabled.
        /// </summary>
        private void ActOnInnerHyperlinks(Action<IEnumerable<Hyperlink>> action)
        {
            if (!IsEnabled)
                return;

            // ToList fixes the set once, so the callbacks' Count and Single see the same links.
            var hyperlinkCollection = (from t in WpfTreeTraversal.GetVisualChildren<TextBlock>(this)
                                       from h in t.Inlines.OfType<Hyperlink>()
                                       select h).ToList();

            action(hyperlinkCollection);
        }

        //When the MultilinkMenulItem is loaded, if the DisableWhenChildIsDisabled is true and there is 
        //only 1 link, bind to the IsEnabled property of the link so that the parent menu item is disabled if the link 
        //is disabled.
        //If the DisableWhenChildIsDisabled is false, clear the binding of the MultilinkMenuItem if there was previousloy a binding.
        private static void OnMultilinkMenuItemLoaded(object sender, RoutedEventArgs eventArgs)
        {
            var multilinkMenuItem = sender as MultilinkMenuItem;
            if (multilinkMenuItem == null)
                return;

            // Runs on every Loaded, so toggling DisableWhenChildIsDisabled takes effect the next
            // time the item loads.
            if (multilinkMenuItem.DisableWhenChildIsDisabled)
            {
                //no point in redoing this binding
                if (multilinkMenuItem._wasPreviouslyLinkedToChild)
                    return;

                multilinkMenuItem.ActOnInnerHyperlinks(hyperlinks =>
                {
                    //if there are multiple links, we don't know which one to use as the sole source
                    if (hyperlinks.Count() != 1)
                        return;

                    var link = hyperlinks.Single();

                    // After this binding, IsEnabled follows the link, so ActOnInnerHyperlinks
                    // stops acting once the link is disabled.
                    multilinkMenuItem.SetBinding(IsEnabledProperty, new Binding("IsEnabled")
                    {
                        Source = link,
                        Mode = BindingMode.OneWay
                    });

                    multilinkMenuItem._wasPreviouslyLinkedToChild = true;
                });
            }
            else if (multilinkMenuItem._wasPreviouslyLinkedToChild)
            {
                // Removes the binding as well as any local value, returning IsEnabled to its
                // default or inherited value.
                multilinkMenuItem.ClearValue(IsEnabledProperty);
                multilinkMenuItem._wasPreviouslyLinkedToChild = false;
            }
        }
    }
}
