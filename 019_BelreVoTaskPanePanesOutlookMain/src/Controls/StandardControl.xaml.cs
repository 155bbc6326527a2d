/*
 * Hosts the typeahead widget, the matched-entity list, a report toolbar and a report control, all
 * tied to a StandardControlViewModel. The constructor binds three dependency properties to the
 * view model, configures the widget, and gives the view model delegates that capture an image of
 * the report control and check whether it is ready. When the widget reports an identifier, the
 * handler either matches it to a widget item and pushes that item out through TypeaheadItem, or
 * falls back to a company lookup that sets SelectedEntity. The toolbar is built once, either at
 * once or after the shared menu config factory finishes loading.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Controls {
	using System;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Data;

	using BelreVo.Platform.Presentation;
	using BelreVo.Platform.Presentation.Typeahead;
	using BelreVo.TaskPane.FuelService;
	using BelreVo.TaskPane.FuelService.Models;
	using BelreVo.TaskPane.FuelService.Services;
	using BelreVo.TaskPane.Lib;
	using BelreVo.TaskPane.Lib.Controls;
	using BelreVo.TaskPane.Panes.OutlookMain.Models;
	using BelreVo.TaskPane.Panes.OutlookMain.Properties;
	using BelreVo.TaskPane.Panes.OutlookMain.Utilities;
	using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;

	using SyneTia;

	/// <summary>
	///  Main Entity Display and Report SidePane form
	/// </summary>
	public partial class StandardControl {
		#region Dependency Properties

		/// <summary>
		/// Set by Widget_OnIdentifierChanged and pushed to the view model one way to source, so the
		/// control never reads this value back.
		/// </summary>
		public static readonly DependencyProperty TypeaheadItemProperty =
			DependencyProperty.Register("TypeaheadItem", typeof(TypeaheadDataSetItem), typeof(StandardControl),
				new FrameworkPropertyMetadata(null,
					FrameworkPropertyMetadataOptions.AffectsRender,
					OnTypeaheadItemChanged));

		public TypeaheadDataSetItem TypeaheadItem {
			get => (TypeaheadDataSetItem)GetValue(TypeaheadItemProperty);
			set => SetValue(TypeaheadItemProperty, value);
		}

		/// <summary>
		/// Bound two ways to the view model; ResolveIdentifier sets it when an identifier cannot be
		/// matched to a widget item.
		/// </summary>
		public static readonly DependencyProperty SelectedEntityProperty =
			DependencyProperty.Register("SelectedEntity", typeof(Entity), typeof(StandardControl),
				new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

		public Entity SelectedEntity {
			get => (Entity)GetValue(SelectedEntityProperty);
			set => SetValue(SelectedEntityProperty, value);
		}

		#endregion

		#region Property Changed Callbacks

		private static void OnTypeaheadItemChanged(DependencyObject d, DependencyPropertyChangedEventArgs args) {
			// Do nothing - callback still needed for binding to work
		}

		#endregion

		#region DP With Properyt Changed Callback And TypeaheadInput

		// Update the widget control passed in when the typeahead input (coming from the VM) changes

		public static readonly DependencyProperty TypeaheadInputProperty =
			DependencyProperty.Register("TypeaheadInput", typeof(string), typeof(StandardControl),
				new FrameworkPropertyMetadata(null,
					FrameworkPropertyMetadataOptions.AffectsRender, OnTypeaheadInputChanged));

		public string TypeaheadInput {
			get => (string)GetValue(TypeaheadInputProperty);
			set => SetValue(TypeaheadInputProperty, value);
		}

		/// <summary>
		/// Copies a non-null input string into the widget. A null input leaves the widget text
		/// unchanged, and exceptions are logged rather than thrown back into the property system.
		/// </summary>
		private static void OnTypeaheadInputChanged(DependencyObject d, DependencyPropertyChangedEventArgs args) {
			try {
				if (args.NewValue == null) {
					return;
				}
				var control = d as StandardControl;
				control?.Widget.SetIdentsStr(args.NewValue.ToString());
			} catch (Exception e) {
				TPLogger.Error(e);
			}
		}

		#endregion

		#region Data Context

		internal StandardControlViewModel ViewModel => DataContext as StandardControlViewModel;

		#endregion

		internal StandardControl(StandardControlViewModel viewModel) {
			DataContext = viewModel;

			// Explicitly construct binding for the report selection two-way source property,
			// to ensure it binds correctly to the same properties as the dependency properties
			Binding inpBinding = new Binding {
				Source = viewModel,
				Path = new PropertyPath(nameof(StandardControlViewModel.TypeaheadInput)),
				Mode = BindingMode.TwoWay
			};
			SetBinding(TypeaheadInputProperty, inpBinding);

			Binding taBinding = new Binding {
				Source = viewModel,
				Path = new PropertyPath(nameof(StandardControlViewModel.TypeaheadItem)),
				Mode = BindingMode.OneWayToSource
			};
			SetBinding(TypeaheadItemProperty, taBinding);

			Binding seBinding = new Binding {
				Source = viewModel,
				Path = new PropertyPath(nameof(StandardControlViewModel.SelectedEntity)),
				Mode = BindingMode.TwoWay
			};
			SetBinding(SelectedEntityProperty, seBinding);

			// The named elements Widget, ReportControl, MatchedTickerList and Toolbar are assigned
			// here, so the widget setup and the delegates below have to follow this call.
			InitializeComponent();

			Widget.SetArgs(viewModel.ConfigInfo.TypeaheadParametersList.ToArray());
			Widget.SetOfficeWindowCallback(Globals.GetActiveOfficeWindow);
			Widget.SetDefaultWidgetText(Properties.Resources.WidgetDefaultText);

			viewModel.EntitiesMaxHeight = GetEntitiesMaxHeight();
			// Both delegates read ReportControl each time they are called, so they give null or
			// false while the control is absent.
			viewModel.FetchReportControlContentsDelegate = () => ReportControl?.AsImage();
			viewModel.IsBrowserLoadedDelegate = () => ReportControl != null && ReportControl.IsReady;

			// If the menu config is already loaded, the toolbar is built now. If loading has not
			// started, Init starts it with this view model's config and builds the toolbar only
			// when loading succeeds. If loading has started but not finished, this constructor
			// builds no toolbar.
			if (FactSearchMenuItemConfigFactory.Loaded) {
				CreateDynamicToolbar();
			} else {
				// Only initialise if the config factory hasn't been defined yet
				if (!FactSearchMenuItemConfigFactory.Inited) {
					FactSearchMenuItemConfigFactory.Init(() => viewModel.ConfigInfo.MenuItemConfig, (loadedOK) => {
						if (loadedOK) {
							CreateDynamicToolbar();
						}
					});
				}
			}
		}

		/// <summary>
		/// Builds one star-sized row and one star-sized column for each provided report class, each
		/// holding a button that runs the view model's command for that class. Each button's Style
		/// follows ReportClass and its IsEnabled follows ReportsSupported, both through converters
		/// that take the class name as parameter. Any existing child makes a repeat call a logged
		/// no-op.
		/// </summary>
		private void CreateDynamicToolbar() {
			if (Toolbar.Children.Count > 0) {
				TPLogger.Error("Toolbar in Sidebar already initialised.");
				return;
			}

			if (ViewModel == null) {
				TPLogger.Error("Invalid view model.");
				return;
			}

			ReportStateMapping mapping = ViewModel.ReportSelectionViewModel.Mapping;
			if (mapping == null) {
				TPLogger.Error("Entity report state mapping not set. Cannot construct toolbar.");
				return;
			}

			var rowHeight = new GridLength(1, GridUnitType.Star);
			Toolbar.RowDefinitions.Add(new RowDefinition { Height = rowHeight });

			// Counts only the provided classes, so the columns stay contiguous: three names with
			// the second not provided give columns 0 and 1.
			int reportPosition = 0;
			var enabledConv = new ReportEnabledConverter();
			var highConv = new TypeToButtonStyleConverter {
				NormalStyle = Resources["HeaderButtonTemplate"] as Style,
				HighlightedStyle = Resources["HeaderButtonHighlightedTemplate"] as Style
			};
			foreach (string reportClassName in mapping.ReportClassNames) {
				if (mapping.ReportClassProvided(reportClassName)) {
					var reportClass = mapping.GetReportClass(reportClassName);

					// Create button and activate with appropriate properties
					Toolbar.ColumnDefinitions.Add(new ColumnDefinition { Width = rowHeight });
					var button = new Button { Content = reportClass.TabTitle };
					button.SetValue(Grid.RowProperty, 0);
					button.SetValue(Grid.ColumnProperty, reportPosition++);
					button.Command = ViewModel.FetchReportEnableCommand(reportClassName);

					var styleBinding = new Binding {
						Converter = highConv,
						ConverterParameter = reportClassName,
						Source = DataContext,
						Path = new PropertyPath(nameof(StandardControlViewModel.ReportClass)),
						Mode = BindingMode.OneWay
					};
					button.SetBinding(StyleProperty, styleBinding);

					var enableBinding = new Binding {
						Converter = enabledConv,
						ConverterParameter = reportClassName,
						Source = DataContext,
						Path = new PropertyPath(nameof(StandardControlViewModel.ReportsSupported)),
						Mode = BindingMode.OneWay
					};
					button.SetBinding(IsEnabledProperty, enableBinding);

					Toolbar.Children.Add(button);
				}
			}
		}

		/// <summary>
		/// With FontSize 12 this gives (8 + 12) * 6 + 28 = 148, room for six rows plus a header.
		/// </summary>
		private double GetEntitiesMaxHeight() {
			double maxVisibleItems = 6;
			double maxHeaderHeight = 28;

			return (8 + MatchedTickerList.FontSize) * maxVisibleItems + maxHeaderHeight;
		}

		/// <summary>
		/// Assumes the GridView has at least two columns. Column 0 gets four times the caption size
		/// scaled by 96/72, and column 1 gets the rest, floored at zero. For example, a size of 12
		/// becomes 16, so column 0 is 64 wide and a list 300 wide leaves 236 for column 1.
		/// </summary>
		private void MatchedTickerList_OnSizeChanged(object sender, SizeChangedEventArgs e) {
			var listView = sender as ListView;
			if (listView == null) {
				return;
			}

			var gridView = listView.View as GridView;
			if (gridView == null) {
				return;
			}

			double ptFontSize = SystemFonts.CaptionFontSize;
			double widthFirstCol = 4 * (ptFontSize * 96d / 72d);

			double actualWidth = listView.ActualWidth;
			gridView.Columns[0].Width = widthFirstCol;
			gridView.Columns[1].Width = actualWidth > widthFirstCol ? actualWidth - widthFirstCol : 0;
		}

		/// <summary>
		/// Only the first identifier is used. TypeaheadItem is set only when the chosen widget item
		/// converts to an entity whose UserFriendlyKey equals the identifier under case-sensitive
		/// ordinal comparison; every other path goes to ResolveIdentifier.
		/// </summary>
		private void Widget_OnIdentifierChanged(object sender, _DLorraNexEvents_IdentifierChangedEvent e) {
			// Guard clause
			if (e.identifiers.Count <= 0) {
				return;
			}

			string id = e.identifiers[0];

			var converter = new TypeAheadToEntityConverter(ViewModel.ConfigInfo);
			BelreVoTypeaheadWidget typeaheadWidget = Widget.GetTypeaheadControl().Widget;

			// Don't know what was selected, just the input - match the widget item selected
			var selectedItem = typeaheadWidget.ActiveItem as TypeaheadDataSetItem;
			if (selectedItem == null) {
				ResolveIdentifier(id);
				return;
			}

			if (selectedItem.Category == null) {
				// Category could only be null for the TypeaheadItem
				// In this case, the second element must have it
				if (typeaheadWidget.Items.Count < 2) {
					ResolveIdentifier(id);
					return;
				}

				// Uses the second widget item instead, and falls back to the lookup if that item
				// also has no category.
				selectedItem = typeaheadWidget.Items[1] as TypeaheadDataSetItem;
				if (selectedItem?.Category == null) {
					ResolveIdentifier(id);
					return;
				}
			}

			// Line up the widget item with an entity
			Entity entity = converter.GetEntity(selectedItem);

			// Fail immediately and resolve the identifier if match returns nothing
			// Or if the key doesn't line up in any way with the one that was issued
			if (string.CompareOrdinal(id, entity?.UserFriendlyKey) != 0) {
				ResolveIdentifier(id);
				return;
			}

			// Good match, pass everything across
			TypeaheadItem = selectedItem;
		}

		/// <summary>
		/// Makes a synchronous company lookup and builds SelectedEntity from the returned symbol,
		/// name and category. A null or unknown category leaves SelectedEntity unchanged.
		/// </summary>
		private void ResolveIdentifier(string id) {
			CompanyInfo companyInfo = ServiceManager.GetCompanyInfo(new CompanyInfoServiceArgs(id, true));

			string category = companyInfo.InfoTypeaheadCategory;
			if (category == null || category == Entity.UnknownCategoryName) {
				return;
			}

			SelectedEntity = new Entity(companyInfo.Symbol, companyInfo.Name, category);
		}
	}
}
