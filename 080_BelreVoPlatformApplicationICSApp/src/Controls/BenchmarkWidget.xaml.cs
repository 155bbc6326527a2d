using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.Model;
using GalaSoft.MvvmLight.Command;

// ReSharper disable RedundantNameQualifier

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
	public partial class BenchmarkWidget : UserControl
	{
		// Track if dependent dependency property changes caused by a user action or the UI itself
		BenchmarkIdentifiersChangedSource _IdChangeSource;

		// Is the control inside InitializeComponent?
		bool _IsInitializing;

		#region SourceBenchmarkMenu DependencyProperty

		public static readonly DependencyProperty SourceBenchmarkMenuProperty = DependencyProperty.Register
		(
			// Property Name
			"SourceBenchmarkMenu",

			// Property Type
			typeof(BenchmarkMenu),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(((d, e) => ((BenchmarkWidget)d).OnSourceBenchmarkMenuChanged(e)))
		);

		/// <inheritdoc cref="SourceBenchmarkMenuProperty"/>
		public BenchmarkMenu SourceBenchmarkMenu
		{
			get => (BenchmarkMenu)GetValue(SourceBenchmarkMenuProperty);
			set => SetValue(SourceBenchmarkMenuProperty, value);
		}

		void OnSourceBenchmarkMenuChanged(DependencyPropertyChangedEventArgs e)
		{
			RebuildBenchmarkMenu();
		}

		#endregion // SourceBenchmarkMenu

		#region ShowIdentifiersOnly

		public static readonly DependencyProperty ShowIdentifiersOnlyProperty = DependencyProperty.Register
		(
			// Property Name
			"ShowIdentifiersOnly",

			// Property Type
			typeof(bool),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(false, (d, e) => ((BenchmarkWidget)d).OnIdentifiersOnlyChanged(e))
		);

		/// <inheritdoc cref="ShowIdentifiersOnlyProperty"/>
		public bool ShowIdentifiersOnly
		{
			get => (bool) GetValue(ShowIdentifiersOnlyProperty);
			set => SetValue(ShowIdentifiersOnlyProperty, value);
		}

		void OnIdentifiersOnlyChanged(DependencyPropertyChangedEventArgs e)
		{
		}

		#endregion // ShowIdentifiersOnly

		#region BenchmarkMenuItems

		static readonly DependencyPropertyKey BenchmarkMenuItemsPropertyKey = DependencyProperty.RegisterReadOnly
		(
			// Property Name
			"BenchmarkMenuItems",

			// Property Type
			typeof(MenuItemCollection),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata()
		);

		internal static readonly DependencyProperty BenchmarkMenuItemsProperty = BenchmarkMenuItemsPropertyKey.DependencyProperty;

		internal MenuItemCollection BenchmarkMenuItems
		{
			get => (MenuItemCollection)GetValue(BenchmarkMenuItemsProperty);
			private set => SetValue(BenchmarkMenuItemsPropertyKey, value);
		}

		void RebuildBenchmarkMenu()
		{
			// A null source menu leaves the previous BenchmarkMenuItems in place rather than
			// clearing them.
			var srcBenchMenu = SourceBenchmarkMenu;
			if (srcBenchMenu == null)
				return;

			var viewModels = new BenchmarkWidgetMenu();
			// A null Children list is treated as empty, so a menu node with no child list still
			// builds.
			foreach (var child in srcBenchMenu.Children ?? Enumerable.Empty<BenchmarkMenuItem>())
				viewModels.Items.Add(TranslateMenuItem(child));

			var uiItems = new MenuItemCollection();
			foreach (var viewModel in viewModels.Items)
				uiItems.Add(CreateUIMenuItem(null, viewModel));
			BenchmarkMenuItems = uiItems;
		}

		BenchmarkWidgetMenuItem TranslateMenuItem(BenchmarkMenuItem src)
		{
			var item = new BenchmarkWidgetMenuItem();
			item.Name = src.DisplayName;

			if (src.HasId)
			{
				// Modify dynamic benchmarks (provides watchlist/composite name)
				var id = BenchmarkIdentifier.Dynamic(src.Id);
				// The checked state is read from the active benchmarks at build time, which is why
				// any change to BenchmarkIdentifiers rebuilds the whole menu.
				item.IsChecked = BenchmarkIdentifiers.Active.Contains(id);
				item.IsCheckable = true;
				// Only items with an Id get the toggle command; the parameter carries both the
				// identifier and the view-model item so the toggle can flip the item's check mark
				// after updating the benchmarks.
				item.Command = new RelayCommand<ToggleDynamicBenchmarkParameter>(ToggleBenchmark);
				item.CommandParameter = new ToggleDynamicBenchmarkParameter(id, item);
			}
			else switch (src.Dialog)
			{
				default:
					break;

				case IDWidgetDialogType.IdentifierLookup:
					item.Command = IdWidgetCommands.LaunchIdentifierLookup;
					break;

				case IDWidgetDialogType.UniverseBuilderEquity:
					item.Command = IdWidgetCommands.LaunchEquityUniverseBuilder;
					break;

				case IDWidgetDialogType.UniverseBuilderDebt:
					item.Command = IdWidgetCommands.LaunchDebtUniverseBuilder;
					break;

				case IDWidgetDialogType.COMPOSEquity:
					item.Command = IdWidgetCommands.LaunchEquityCompositeBuilder;
					break;

				case IDWidgetDialogType.COMPOSDebt:
					item.Command = IdWidgetCommands.LaunchDebtCompositeBuilder;
					break;
			}

			foreach (var child in src.Children ?? Enumerable.Empty<BenchmarkMenuItem>())
				item.Children.Add(TranslateMenuItem(child));

			// Menu items without a command and without children can show empty popup menus
			// (e.g. entries whose dynamic children do not appear). A disabled dummy command
			// works around this.
			if (item.Command == null && item.Children.Count == 0)
			     item.Command = new RelayCommand(() => { }, () => false);
			
			return item;
		}

		/// <summary>
		/// The change source must be set before BenchmarkIdentifiers is assigned, because the
		/// property-changed handler reads it once and then resets it to Other.
		/// </summary>
		void ToggleBenchmark(ToggleDynamicBenchmarkParameter benchmark)
		{
			var wasChecked = benchmark.MenuItem.IsChecked;
			if (wasChecked) {
				_IdChangeSource = BenchmarkIdentifiersChangedSource.UserModifiedBenchmark;
				// Removing when already checked and adding otherwise; the check mark is flipped
				// afterwards, so it reflects the new state even though the rebuild triggered by
				// the assignment has already replaced the menu.
				BenchmarkIdentifiers = BenchmarkIdentifiers.Without(benchmark.Identifier);
			} else {
				_IdChangeSource = BenchmarkIdentifiersChangedSource.UserModifiedBenchmark;
				BenchmarkIdentifiers = BenchmarkIdentifiers.WithActive(benchmark.Identifier);
			}
			benchmark.MenuItem.IsChecked = !wasChecked;
		}

		/// <summary>
		/// Immutable pair passed as the command parameter of a dynamic benchmark item.
		/// </summary>
		struct ToggleDynamicBenchmarkParameter
		{
			public readonly BenchmarkIdentifier Identifier;
			public readonly BenchmarkWidgetMenuItem MenuItem;

			public ToggleDynamicBenchmarkParameter(BenchmarkIdentifier identifier, BenchmarkWidgetMenuItem menuItem)
			{
				Identifier = identifier;
				MenuItem = menuItem;
			}
		}

		/// <summary>
		/// Builds the WPF item bound to the view-model item. IsChecked binds one way so that
		/// clicking a checkable item cannot write back; the toggle command owns the checked state.
		/// </summary>
		MenuItem CreateUIMenuItem(MenuItem parent, BenchmarkWidgetMenuItem item)
		{
			var uiItem = new MenuItem();
			uiItem.DataContext = item;
			uiItem.SetBinding(HeaderedItemsControl.HeaderProperty, "Name");
			uiItem.SetBinding(MenuItem.IsCheckableProperty, "IsCheckable");
			uiItem.SetBinding(MenuItem.IsCheckedProperty, new Binding("IsChecked") {Mode = BindingMode.OneWay});
			uiItem.SetBinding(MenuItem.CommandProperty, "Command");
			uiItem.SetBinding(MenuItem.CommandParameterProperty, "CommandParameter");
			// Copying the base widget's command bindings lets the IdWidget launch commands resolve
			// from inside the popup menu.
			uiItem.CommandBindings.AddRange(_BaseWidget.CommandBindings);

			// Lazy query: child items are only created when ItemsSource enumerates it, and each
			// enumeration creates new items.
			var childItems = item.Children.Select(child => CreateUIMenuItem(uiItem, child));

			// We want to avoid creating items until we're actually going to open the menu. If the parent
			// is null, we have to create them immediately because there is nothing to link the opening
			// event to. Otherwise, we can hook up to the parent's event that it's opening to manage it.
			if (parent == null)
			{
				uiItem.ItemsSource = childItems;
			}
			else
			{
				RoutedEventHandler submenuOpened = null;
				submenuOpened = (s, _) =>
				{
					uiItem.ItemsSource = childItems;
					// The handler detaches itself so ItemsSource is assigned once, on the first
					// opening of the parent.
					parent.SubmenuOpened -= submenuOpened;
				};
				parent.SubmenuOpened += submenuOpened;
			}

			return uiItem;
		}

		#endregion BenchmarkMenuItems

		#region BenchmarkIdentifiers DependencyProperty

		public static readonly DependencyProperty BenchmarkIdentifiersProperty = DependencyProperty.Register
		(
			// Property Name
			"BenchmarkIdentifiers",

			// Property Type
			typeof(BenchmarkIdentifierCollection),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(BenchmarkIdentifierCollection.Empty,
				FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
				(d, e) => ((BenchmarkWidget)d).OnBenchmarkIdentifiersChanged(e),
				(d, v) => ((BenchmarkWidget)d).CoerceBenchmarkIdentifiers(v))
		);

		/// <inheritdoc cref="BenchmarkIdentifiersProperty"/>
		public BenchmarkIdentifierCollection BenchmarkIdentifiers
		{
			get => (BenchmarkIdentifierCollection)GetValue(BenchmarkIdentifiersProperty);
			set => SetValue(BenchmarkIdentifiersProperty, value);
		}

		public event EventHandler<BenchmarkIdentifiersChangedEventArgs> BenchmarkIdentifiersChanged;

		/// <summary>
		/// Order matters here. The change source is captured and reset first so that the base
		/// widget update below, which can come back through OnBaseIdentifiersChanged, does not
		/// carry the user's source. The event is raised last, after the base widget and menu
		/// already match the new value.
		/// </summary>
		void OnBenchmarkIdentifiersChanged(DependencyPropertyChangedEventArgs e)
		{
			var baseWidget = _BaseWidget;
			var changeSource = _IdChangeSource;

			// This avoids a two-way recursion, since this parent control is the direct
			// source of change events.
			_IdChangeSource = BenchmarkIdentifiersChangedSource.Other;
			baseWidget.Identifiers = BenchmarkIdentifiers.ToIdentifiers();
			RebuildBenchmarkMenu();
			BenchmarkIdentifiersChanged?.Invoke(this, new BenchmarkIdentifiersChangedEventArgs(
				(BenchmarkIdentifierCollection)e.OldValue,
				(BenchmarkIdentifierCollection)e.NewValue,
				changeSource));
		}

		/// <summary>
		/// A null assignment becomes the Empty collection, so readers of BenchmarkIdentifiers never
		/// see null.
		/// </summary>
		object CoerceBenchmarkIdentifiers(object value)
			=> (value as BenchmarkIdentifierCollection) ?? BenchmarkIdentifierCollection.Empty;

		/// <summary>
		/// Maps the base widget's change source to the benchmark one, then reconciles the current
		/// benchmarks against the typed identifiers; that assignment raises
		/// BenchmarkIdentifiersChanged with the mapped source.
		/// </summary>
		void OnBaseIdentifiersChanged(object sender, IdentifiersChangedEventArgs e)
		{
			// We just want to know if the base widget has been cleared or modified, so we
			// can update our Benchmark to match and know that the change was user-generated.
			if (e.Source == IdentifiersChangedSource.UserCleared)
				_IdChangeSource = BenchmarkIdentifiersChangedSource.UserCleared;
			else if (e.Source == IdentifiersChangedSource.UserModified)
				_IdChangeSource = BenchmarkIdentifiersChangedSource.UserModified;
			else if (e.Source == IdentifiersChangedSource.LocalExchangeChanged)
				_IdChangeSource = BenchmarkIdentifiersChangedSource.LocalExchangeChanged;
			else
				_IdChangeSource = BenchmarkIdentifiersChangedSource.Other;

			var benchmarks = BenchmarkIdentifiers;
			var identifiers = _BaseWidget.Identifiers;
			BenchmarkIdentifiers = benchmarks.Reconcile(identifiers);
		}

		#endregion // BenchmarkIdentifiers

		#region IdentifierTypes

		public static readonly DependencyProperty IdentifierTypesProperty = DependencyProperty.Register
		(
			// Property Name
			"IdentifierTypes",

			// Property Type
			typeof(IEnumerable<string>),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(null, (d, e) => ((BenchmarkWidget)d).OnIdentifierTypesChanged(e))
		);

		/// <inheritdoc cref="IdentifierTypesProperty"/>
		[TypeConverter(typeof(IdWidget.IdentifierTypesXamlTypeConverter))]
		public IEnumerable<string> IdentifierTypes
		{
			get => (IEnumerable<string>)GetValue(IdentifierTypesProperty);
			set => SetValue(IdentifierTypesProperty, value);
		}

		void OnIdentifierTypesChanged(DependencyPropertyChangedEventArgs e)
		{
		}

		#endregion // IdentifierTypes

		#region WidgetType

		public static readonly DependencyProperty WidgetTypeProperty = DependencyProperty.Register
		(
			// Property Name
			"WidgetType",

			// Property Type
			typeof(IdWidgetType),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(IdWidgetType.Standard, (d, e) => ((BenchmarkWidget)d).OnWidgetTypeChanged(e))
		);

		/// <inheritdoc cref="WidgetTypeProperty"/>
		public IdWidgetType WidgetType
		{
			get => (IdWidgetType)GetValue(WidgetTypeProperty);
			set => SetValue(WidgetTypeProperty, value);
		}

		void OnWidgetTypeChanged(DependencyPropertyChangedEventArgs e)
		{
		}

		#endregion // WidgetType

		#region IsScreeningEnabled

		public static readonly DependencyProperty IsScreeningEnabledProperty = DependencyProperty.Register
		(
			// Property Name
			"IsScreeningEnabled",

			// Property Type
			typeof(bool),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(false, (d, e) => ((BenchmarkWidget)d).OnIsScreeningEnabledChanged(e))
		);

		/// <inheritdoc cref="IsScreeningEnabledProperty"/>
		public bool IsScreeningEnabled
		{
			get => (bool)GetValue(IsScreeningEnabledProperty);
			set => SetValue(IsScreeningEnabledProperty, value);
		}

		void OnIsScreeningEnabledChanged(DependencyPropertyChangedEventArgs e)
		{
		}

		#endregion // IsScreeningEnabled

		#region IsSortMenuEnabled

		public static readonly DependencyProperty IsSortMenuEnabledProperty = DependencyProperty.Register
		(
			// Property Name
			"IsSortMenuEnabled",

			// Property Type
			typeof(bool),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(false, (d, e) => ((BenchmarkWidget)d).OnIsSortMenuEnabledChanged(e))
		);

		/// <inheritdoc cref="IsSortMenuEnabledProperty"/>
		public bool IsSortMenuEnabled
		{
			get => (bool)GetValue(IsSortMenuEnabledProperty);
			set => SetValue(IsSortMenuEnabledProperty, value);
		}

		void OnIsSortMenuEnabledChanged(DependencyPropertyChangedEventArgs e)
		{
		}

		#endregion // IsSortMenuEnabled

		#region SelectionMode

		public static readonly DependencyProperty SelectionModeProperty = DependencyProperty.Register
		(
			// Property Name
			"SelectionMode",

			// Property Type
			typeof(IdentifierSelectionMode),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(IdentifierSelectionMode.Single, (d, e) => ((BenchmarkWidget)d).OnSelectionModeChanged(e))
		);

		/// <inheritdoc cref="SelectionModeProperty"/>
		public IdentifierSelectionMode SelectionMode
		{
			get => (IdentifierSelectionMode)GetValue(SelectionModeProperty);
			set => SetValue(SelectionModeProperty, value);
		}

		void OnSelectionModeChanged(DependencyPropertyChangedEventArgs e)
		{
		}

		#endregion // SelectionMode

		#region LocalExchange

		public static readonly DependencyProperty LocalExchangeProperty = DependencyProperty.Register
		(
			// Property Name
			"LocalExchange",

			// Property Type
			typeof(string),

			// Owner Type
			typeof(BenchmarkWidget),

			// Property Metadata
			new FrameworkPropertyMetadata(null, (d, e) => ((BenchmarkWidget)d).OnLocalExchangeChanged(e))
		);

		/// <inheritdoc cref="LocalExchangeProperty"/>
		public string LocalExchange
		{
			get => (string)GetValue(LocalExchangeProperty);
			set => SetValue(LocalExchangeProperty, value);
		}

		void OnLocalExchangeChanged(DependencyPropertyChangedEventArgs e)
		{
		}

		#endregion // LocalExchange

		#region ParentHwnd

		public static readonly DependencyProperty ParentHwndProperty = DependencyProperty.Register
		(
			// Property Name
			"ParentHwnd",

			// Property Type
			typeof(IntPtr),

			// Owner Type
			typeof(BenchmarkWidget)
		);

		/// <inheritdoc cref="ParentHwndProperty"/>
		public IntPtr ParentHwnd
		{
			get => (IntPtr)GetValue(ParentHwndProperty);
			set => SetValue(ParentHwndProperty, value);
		}

		#endregion // ParentHwnd

		#region WatermarkText

		public static readonly DependencyProperty WatermarkTextProperty = DependencyProperty.Register
		(
			// Property Name
			"WatermarkText",

			// Property Type
			typeof(string),

			// Owner Type
			typeof(BenchmarkWidget)
		);

		/// <inheritdoc cref="WatermarkTextProperty"/>
		public string WatermarkText
		{
			get => (string)GetValue(WatermarkTextProperty);
			set => SetValue(WatermarkTextProperty, value);
		}

		#endregion // WatermarkText


		/// <summary>
		/// The constructor builds the menu before any SourceBenchmarkMenu is set, so this call
		/// returns early unless a value is already present.
		/// </summary>
		public BenchmarkWidget() {
			// This call is required by the designer.
			InitializeComponent();

			// Go through the entire menu metadata and generate all UI elements
			RebuildBenchmarkMenu();
		}

		/// <summary>
		/// Sets the keyboard focus to the control's input.
		/// </summary>
		public void SetFocusToTypeahead()
		{
			// Focus is only moved once the inner widget exists and is initialized; otherwise the
			// call does nothing.
			if (_BaseWidget is {IsInitialized: true})
				_BaseWidget.SetFocus();
		}

		public override void BeginInit() {
			base.BeginInit();
			// The flag is only raised when content already exists at BeginInit time.
			if (Content != null)
				_IsInitializing = true;
		}

		public override void EndInit() {
			base.EndInit();
			if (_IsInitializing)
				_IsInitializing = false;
		}
	}
}
