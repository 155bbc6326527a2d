/*
 * Builds a context menu with one entry per entity in the view model, each labelled with the
 * entity's key and name, so the user can pick which entity an ambiguous name means. Each entry is
 * a FactSearchMenuItem whose submenu starts with a "Tag Text" command and a separator. Choosing
 * that command writes the entity into the view model's SelectedEntity, which is the menu's only
 * output. ChildItemStyle is applied to the entries as they are built and can be changed
 * afterwards.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Controls {
	using System;
	using System.Windows;
	using System.Windows.Controls;

	using BelreVo.TaskPane.Lib;
	using BelreVo.TaskPane.Lib.Controls;
	using BelreVo.TaskPane.Panes.OutlookMain.Models;
	using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;
	using BelreVo.Utilities.Atlas;

	/// <summary>
	/// Context menu that offers a user several options to disambiguate a name
	/// that maps to multiple entities
	/// </summary>
	public partial class DisambiguationMenu {
		#region ItemStyle

		public Style ChildItemStyle {
			get => (Style)GetValue(ChildItemStyleProperty);
			set => SetValue(ChildItemStyleProperty, value);
		}

		public static readonly DependencyProperty ChildItemStyleProperty =
			DependencyProperty.Register("ChildItemStyle", typeof(Style), typeof(DisambiguationMenu),
				new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender,
					OnChildItemStyleChanged));

		/// <summary>
		/// Reapplies a new, non-null Style to the menu's direct MenuItem children only, and leaves
		/// items inside submenus as they are. A null value or a value that is not a Style changes
		/// nothing, and errors are logged rather than thrown.
		/// </summary>
		private static void OnChildItemStyleChanged(DependencyObject d, DependencyPropertyChangedEventArgs args) {
			try {
				if (args.NewValue == null) {
					return;
				}
				var menu = d as DisambiguationMenu;
				if (menu == null) {
					return;
				}
				var style = args.NewValue as Style;
				if (style == null) {
					return;
				}

				foreach (var item in menu.Items) {
					var menuItem = item as MenuItem;
					if (menuItem != null) {
						menuItem.Style = style;
					}
				}
			} catch (Exception e) {
				TPLogger.Error(e);
			}
		}

		#endregion

		// Data Context

		private DisambiguationMenuViewModel ViewModel
			=> DataContext as DisambiguationMenuViewModel;

		public DisambiguationMenu(DisambiguationMenuViewModel disambiguationMenuViewModel) {
			InitializeComponent();

			DataContext = disambiguationMenuViewModel;

			// This must run before the items are built, because CreateMenuItem copies
			// ChildItemStyle into each item when it creates it; the default style is taken from
			// the DummyStyleMenuItem element.
			if (ChildItemStyle == null) {
				ChildItemStyle = DummyStyleMenuItem.Style;
			}

			// Removes any items declared in markup, so the menu holds only entity entries, in the
			// order of Entities.
			Items.Clear();
			foreach (Entity entity in disambiguationMenuViewModel.Entities) {
				MenuItem item = CreateMenuItem(entity);
				if (item != null) {
					Items.Add(item);
				}
			}
		}

		/// <summary>
		/// Create the menu item (and submenu, if any)
		/// </summary>
		/// <returns>MenuItem - The top-level menu item</returns>
		private MenuItem CreateMenuItem(Entity entity) {
			var item = new FactSearchMenuItem {
				Header = entity.UserFriendlyKey + " - " + entity.Name,
				EntityTypeAndID = entity.TypeAndID(),
				Style = ChildItemStyle,
				ChildItemStyle = ChildItemStyle,
				Config = ViewModel.MoreMenuItemConfig
			};

			// Inserting at index 0 and then at index 1 puts "Tag Text" first and the separator
			// second, ahead of anything the FactSearchMenuItem already holds.
			var newTickerItem = new MenuItem {
				Header = "Tag Text",
				Command = new RelayCommand(param => { ProcessSelection(entity); }),
				Style = ChildItemStyle
			};

			item.Items.Insert(0, newTickerItem);
			item.Items.Insert(1, new Separator());

			return item;
		}

		/// <summary>
		/// Receives the entity captured by the command's closure in CreateMenuItem.
		/// </summary>
		private void ProcessSelection(Entity entity) {
			var viewModel = (DisambiguationMenuViewModel)DataContext;
			viewModel.SelectedEntity = entity;
		}
	}
}
