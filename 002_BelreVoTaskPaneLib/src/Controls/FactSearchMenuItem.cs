/*
 * Builds a context submenu for one entity from two inputs: a "type|id" string and a configuration
 * that maps entity types to option trees. A change to either dependency property rebuilds the
 * items, and nothing is built until both are set, so they can be assigned in either order.
 * Top-level entries are an optional "Broadcast ID" item and one item per configured option, with
 * branch options becoming nested submenus and leaf options becoming commands. Clicking a leaf
 * builds a popup link from the option's link and the entity id and hands it to
 * ServiceManager.Syvarel, while Broadcast sends the id through a new BelreVoAppInternalClass
 * instance.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.FuelService;
using BelreVo.Interop.BelreVoApp;

namespace BelreVo.TaskPane.Lib.Controls
{
    /// <summary>
    /// See FactSearchMenuItem.xaml for why this logic needs to live here and not in the xaml
    /// </summary>
    public partial class FactSearchMenuItem : MenuItem
    {
        #region Constants
        public const string EntityTypeEquity = "equity";
        public const string EntityTypeIndex = "index";
        public const string EntityTypePeople = "people";
        #endregion

        public string EntityTypeAndID
        {
            get { return (string)GetValue(EntityTypeAndIDProperty); }
            set { SetValue(EntityTypeAndIDProperty, value); }
        }

        /// <summary>
        /// AffectsRender is set, but the real effect is the change callback, which rebuilds the
        /// items whenever a non-null value is assigned.
        /// </summary>
        public static readonly DependencyProperty EntityTypeAndIDProperty =
            DependencyProperty.Register("EntityTypeAndID", typeof(string), typeof(FactSearchMenuItem),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender, OnEntityTypeAndIDChanged));

        public System.Windows.Style ChildItemStyle
        {
            get { return (System.Windows.Style)GetValue(ChildItemStyleProperty); }
            set { SetValue(ChildItemStyleProperty, value); }
        }

        /// <summary>
        /// A new style is pushed onto existing top-level items by the change callback, and items
        /// created later pick it up during the build.
        /// </summary>
        public static readonly DependencyProperty ChildItemStyleProperty =
            DependencyProperty.Register("ChildItemStyle", typeof(System.Windows.Style), typeof(FactSearchMenuItem),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender, OnChildItemStyleChanged));

        public FactSearchMenuItemConfig Config
        {
            get { return (FactSearchMenuItemConfig)GetValue(ConfigProperty); }
            set { SetValue(ConfigProperty, value); }
        }
        
        public static readonly DependencyProperty ConfigProperty =
            DependencyProperty.Register("Config", typeof(FactSearchMenuItemConfig), typeof(FactSearchMenuItem),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender, OnConfigChanged));

        private static void OnEntityTypeAndIDChanged(DependencyObject d, DependencyPropertyChangedEventArgs args)
        {
            try 
	        {	        
                // Clearing the value to null leaves the current items in place instead of emptying
                // the menu.
                if (args.NewValue == null) { return; }
                FactSearchMenuItem favoriteMenuItem = d as FactSearchMenuItem;
                if (favoriteMenuItem == null) { return; }
                favoriteMenuItem.BuildMenuItems();
	        }
	        catch (Exception e){	TPLogger.Error(e); }
        }

        private static void OnChildItemStyleChanged(DependencyObject d, DependencyPropertyChangedEventArgs args)
        {
            try 
	        {	        
                if (args.NewValue == null) { return; }
                FactSearchMenuItem favoriteMenuItem = d as FactSearchMenuItem;
                if (favoriteMenuItem == null) { return; }
                Style style = args.NewValue as Style;
                if (style == null) { return; }
                // Only direct children are restyled here; nested submenu items keep the style they
                // had when they were built.
                foreach (object item in favoriteMenuItem.Items) 
	            {
                    MenuItem menuItem = item as MenuItem;
                    if (menuItem != null)
                    {
                        menuItem.Style = style;
                    }
	            }
	        }
	        catch (Exception e){	TPLogger.Error(e); }
        }

        private static void OnConfigChanged(DependencyObject d, DependencyPropertyChangedEventArgs args)
        {
            try 
	        {	        
                if (args.NewValue == null) { return; }
                FactSearchMenuItem favoriteMenuItem = d as FactSearchMenuItem;
                if (favoriteMenuItem == null) { return; }
                favoriteMenuItem.BuildMenuItems();
	        }
	        catch (Exception e){	TPLogger.Error(e); }
        }

        public FactSearchMenuItem()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Need to be careful when using this command generator because it uses closure, i.e.
        /// it captures the outer variable that are used in the declaration. Make sure to declare
        /// a different variable for each call instead of using the same variable and assigning
        /// different values to it.
        /// </summary>
        /// <param name="option">Configuration settings</param>
        /// <returns>Command if config file contains sufficient metadata; otherwise, null</returns>
        private ICommand GenerateProcessWorkstationLinkCommand(FactSearchMenuItemConfig.Option option)
        {
            // The command always runs and reads the link only when clicked, so editing option.Link
            // after the build changes what a click opens.
            return new RelayCommand(delegate(object param)
            {
                ProcessWorkstationLink(option.Link);
            });
        }

        private ICommand GenerateBroadcastCommand(string id)
        {
            return new RelayCommand(delegate(object param)
            {
                Broadcast(id);
            });
        }

        private void BuildMenuItems()
        {
            FactSearchMenuItemConfig config = this.Config;
            // Each early return happens before Items.Clear, so input that is incomplete or fails
            // validation keeps the previously built items visible.
            if (config == null || config.EntityOptions == null) { return; }
            if (this.EntityTypeAndID == null) { return; }
            //  Even though we have two input values, we literally need to combine them
            // into one because of how our styling works in XAML. 
            // So we need to decompose it here.
            string[] subStrings = this.EntityTypeAndID.Split('|');
            // For example "equity|42" splits into "equity" and "42", but "equity|4|2" yields three
            // parts and nothing is built; "equity|" passes with an empty id, and clicking a link
            // later does nothing.
            if (subStrings.Length != 2) { return; }

            string entityType = subStrings[0];
            string selectedId = subStrings[1];

            if (config.EntityOptions.ContainsKey(entityType) == false) { return; }
            IList<FactSearchMenuItemConfig.Option> options = config.EntityOptions[entityType];
            // An entity type mapped to a null or empty option list also keeps the old items.
            if (options == null || options.Count <= 0) { return; }

            this.Items.Clear();
            System.Windows.Style childItemStyle = this.ChildItemStyle;
            // The broadcast entry is offered only outside standalone use, and it always comes
            // before the configured options; its Style may be null when no ChildItemStyle is set.
            if (false == StandaloneUtilities.IsStandaloneOfficeUser())
            {
                MenuItem broadcastMenu = new MenuItem() { Header = "Broadcast ID", Command = GenerateBroadcastCommand(selectedId), Style = childItemStyle };
                this.Items.Add(broadcastMenu);
            }

            IList<MenuItem> menuItems;
            menuItems = BuildMenuItems(options);
            if (menuItems != null && menuItems.Count > 0)
            {
                foreach (MenuItem item in menuItems)
                {
                    this.Items.Add(item);
                }
            }
        }

        /// <summary>
        /// Recursively converts options into menu items and returns null, not an empty list, when
        /// nothing usable results. A branch whose sub-options all produce nothing is dropped
        /// entirely, so an option tree with no leaves yields no items at any level.
        /// </summary>
        private IList<MenuItem> BuildMenuItems(IEnumerable<FactSearchMenuItemConfig.Option> options)
        {
            IList<MenuItem> menuItems = new List<MenuItem>();
            System.Windows.Style childItemStyle = this.ChildItemStyle;
            foreach (FactSearchMenuItemConfig.Option option in options)
            {
                MenuItem menuItem = new MenuItem() { Header = option.Caption };
                if (childItemStyle != null)
                {
                    menuItem.Style = childItemStyle;
                }             
                // An option with sub-options is treated as a branch and never gets a command, even
                // if it also carries a link.
                if (option.SubOptions != null && option.SubOptions.Count > 0)
                {
                    IList<MenuItem> subMenuItems = BuildMenuItems(option.SubOptions);
                    if (subMenuItems != null && subMenuItems.Count > 0)
                    {
                        foreach (MenuItem subMenuItem in subMenuItems)
                        {
                            menuItem.Items.Add(subMenuItem);
                        }
                        menuItems.Add(menuItem);
                    }
                }
                else
                {
                    menuItem.Command = GenerateProcessWorkstationLinkCommand(option);
                    if (menuItem.Command != null)
                    {
                        menuItems.Add(menuItem);
                    }
                }
            }
            if (menuItems.Count <= 0) { return null; }
            return menuItems;
        }

        private void Broadcast(string id)
        {
            try
            {
                // Do not use AppDependentObjectFactory.Application because FactSearch could be clicked from Standalone Application
                // (that does not have access to AppDependentObjectFactory.Application). An example is Chronos Analytical Model Data Derivation
                // Screen. FactSearch is visible in Chronos Analytical Model Data.
                IBelreVoAppInternal belrevoAppInternal = new BelreVoAppInternalClass();
                belrevoAppInternal.BroadcastIdentifier(id);
                // The identifier is broadcast first and only then is the SHOW_ALL action sent; an
                // exception from either call is logged and not rethrown.
                ServiceManager.Syvarel("syvarel://belrevo?ACTION=SHOW_ALL");
            }
            catch (Exception e) { TPLogger.Error(e); }
        }

        /// <summary>
        /// SYVAREL is used because we do NOT want to open these links within the Excel add-in sidebar. 
        /// We would like each of these links to be opened up in its own browser instance.
        /// </summary>
        private void ProcessWorkstationLink(string link)
        {
            string itemId = null;
            // The id is taken again from EntityTypeAndID at click time, so a value changed after
            // the menu was built sends the newer id.
            if (this.EntityTypeAndID == null) { return; }
            string[] subStrings = this.EntityTypeAndID.Split('|');
            if (subStrings.Length == 2) { itemId = subStrings[1]; }
            if (itemId == null || itemId.Length <= 0) { return; }

            // The separator depends on whether the link already has a query string: "page" becomes
            // "page?FLOAT_WINDOW=TRUE&WINDOW=POPUP&BRING_TO_TOP=TRUE&ACTION=SET_IDENTIFIER&IDENTIFIER=42",
            // while "page?a=1" continues with "&FLOAT_WINDOW=TRUE...".
            StringBuilder stringBuilder = new StringBuilder(link.Contains("?") ? "&" : "?");
            stringBuilder.Append("FLOAT_WINDOW=TRUE&WINDOW=POPUP&BRING_TO_TOP=TRUE");
            stringBuilder.Append("&ACTION=SET_IDENTIFIER&IDENTIFIER=");
            StringBuilder fullLink = new StringBuilder(link);
            fullLink.Append(stringBuilder);
            fullLink.Append(itemId);
            // The logged event records only the configured link, without the added parameters or
            // the id.
            Dictionary<string, string> data = new Dictionary<string, string>  { { "url", link } };
            TPLogger.LogSidebarEvent("FactSearchMenuLink", data);
            ServiceManager.Syvarel(fullLink.ToString());
        }
    }
}
