/*
 * Hosts the native identifier widget inside this WPF control and manages its lifecycle. On the
 * first Loaded event the widget is configured from the control's dependency properties, which are
 * flattened into KEY=VALUE argument strings. Later property changes rebuild it through
 * ReinitializeWidget, which replaces Content with a fresh widget. Two flags coordinate this:
 * _IsInitialized holds back change callbacks until the first build, and _NeedsInitialization
 * defers a rebuild requested while unloaded to the next Loaded. Widget event handlers are attached
 * on each build and detached before a widget is discarded.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using SyneTia;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
	public partial class IdWidget
	{
		#region Private members
		/// <summary>
		/// Keys of the KEY=VALUE strings handed to the widget; SetMultiIdModeArgName and
		/// ParentHwndArgName are also sent through RunCommand when those properties change after
		/// initialization.
		/// </summary>
		private const string SetMultiIdModeArgName = "SET_MULTI_IDS_MENU_ITEM_STATE";

		private const string IdentifierTypesArgName = "TYPES";
		private const string DBSArgName = "DBS";
		/// <summary>
		/// Not a key but a query fragment, passed to SetTypeaheadAdditionalParams only when
		/// IsTypeAheadPrimaryOnly is true.
		/// </summary>
		private const string TypeAheadPrimaryOnlyArgValue = "&include=equity:is_primary:1";
		private const string IdentifierResolutionTypeArgsName = "IDENT_RESOLUTION";
		private const string WidgetTypeArgName = "WIDGET_TYPE";
		private const string ParentHwndArgName = "PARENT";
		private const string IsPortfolioCompositingEnabledArgName = "USE_COMPOSITE";
		private const string IsScreeningEnabledArgName = "ADD_UNIV_LOOKUP";
		private const string IsCompositeCreationEnabledArgName = "ADD_UNIV_CREATE_COMPOSITE";
		private const string ShowIdentifiersOnlyArgName = "IDENT_ONLY";
		private const string IsPorfolioOrderReversedArgName = "REVERSE_OFDB_IDENT_ORDER";
		private const string DisableSortMenuArgName = "REMOVE_SORT_MENU";
		private const string CanUserChangeSelectionModeArgName = "ADD_MULTI_IDS_MENU_ITEM";
		private const string IsCategoryGroupingEnabledArgName = "WIDGET_USE_CATEGORIES";
		private const string TypeaheadIncludesArgName = "TYPEAHEAD_INCLUDES";
		private const string TypeaheadExcludesArgName = "TYPEAHEAD_EXCLUDES";
		private const string DontCreateLookupMenuArgName = "CREATE_BENCHMARK_MENU";
		private const string LocalExchangeArgName = "LOCAL_EXCHANGE";

		/// <summary>
		/// Set after the first InitializeWidget in OnLoaded and never reset, so later Loaded events
		/// take the rebuild path instead.
		/// </summary>
		private bool _IsInitialized;

		/// <summary>
		/// Cleared at the end of InitializeWidget; ReinitializeWidget sets it again when called
		/// while unloaded, so the next Loaded performs the rebuild.
		/// </summary>
		private bool _NeedsInitialization = true;

		private IDWidgetWPFControl Widget
		{
			get { return this._Widget; }
		}
		#endregion // Private members

		public IdWidget()
		{
			InitializeComponent();
			this.CommandBindings.AddRange(this.CreateCommandBindings());
			this.Loaded += this.OnLoaded;
		}

		private void OnLoaded(object sender, RoutedEventArgs e)
		{
			// Loaded can fire again after the control is removed from and re-added to the visual
			// tree; when no rebuild is pending, this check skips rebuilding.
			if (_NeedsInitialization)
			{
				if (!_IsInitialized)
				{
					InitializeWidget(Widget);
					_IsInitialized = true;
				}
				else
				{
					ReinitializeWidget();
				}
			}
		}

		private void ReinitializeWidget()
		{
			// There is currently no way to officially re-initialize a widget. Unloading a widget's WindowsFormsHost causes a race
			// condition error with the idwidget's progress indicator thread, so we're creating a whole new widget here. If the widget
			// previously had focus, we retain it with a special call.
			if (!this.IsLoaded)
			{
				this._NeedsInitialization = true;
				return;
			}
			// Focus is read before the swap because the old widget leaves Content afterwards.
			var hadFocus = this.Widget != null && this.Widget.HasFocus();
			
			var oldWidget = this.Widget;
			// Detaching keeps the discarded widget's events from reaching this control's handlers.
			this.DetachWidgetEventHandlers(oldWidget);

			var newWidget = new IDWidgetWPFControl();
			this.Content = this._Widget = newWidget;
			this.InitializeWidget(newWidget);

			if (hadFocus)
				this.SetFocus();
		}

		private void InitializeWidget(IDWidgetWPFControl widget)
		{
			bool isMultiIdMode = this.SelectionMode == IdentifierSelectionMode.Multiple;

			// Booleans become TRUE or FALSE through invariant upper-casing; REMOVE_SORT_MENU and
			// CREATE_BENCHMARK_MENU carry negated properties, so IsSortMenuEnabled false yields
			// REMOVE_SORT_MENU=TRUE.
			var dict = new Dictionary<string, string>
			{
				{IsCompositeCreationEnabledArgName, this.IsCompositeCreationEnabled.ToString().ToUpper(CultureInfo.InvariantCulture) },
				{IsScreeningEnabledArgName, this.IsScreeningEnabled.ToString().ToUpper(CultureInfo.InvariantCulture) },
				{ParentHwndArgName, this.ParentHwnd.ToString() },
				{IsPorfolioOrderReversedArgName, this.IsPorfolioOrderReversed.ToString().ToUpper(CultureInfo.InvariantCulture) },
				{DisableSortMenuArgName, (!this.IsSortMenuEnabled).ToString().ToUpper(CultureInfo.InvariantCulture) },
				{IsPortfolioCompositingEnabledArgName, this.IsPortfolioCompositingEnabled.ToString().ToUpper(CultureInfo.InvariantCulture) },
				{CanUserChangeSelectionModeArgName, this.CanUserChangeSelectionMode.ToString().ToUpper(CultureInfo.InvariantCulture) },
				{IsCategoryGroupingEnabledArgName, this.IsCategoryGroupingEnabled.ToString().ToUpper(CultureInfo.InvariantCulture) },
				{SetMultiIdModeArgName, isMultiIdMode.ToString().ToUpper(CultureInfo.InvariantCulture) },
				{WidgetTypeArgName, this.WidgetType.Id },
				{DontCreateLookupMenuArgName, (!this.OverrideLookup).ToString().ToUpper(CultureInfo.InvariantCulture)},
			};

			if (this.ShowIdentifiersOnly)
				dict.Add(IdWidget.ShowIdentifiersOnlyArgName, "TRUE");

			if (this.TypeaheadIncludes != null)
				dict[IdWidget.TypeaheadIncludesArgName] = String.Join(" ", TypeaheadIncludes.ToArray());

			if (this.TypeaheadExcludes != null)
				dict[IdWidget.TypeaheadExcludesArgName] = String.Join(" ", TypeaheadExcludes.ToArray());

			if (this.IdentifierTypes != null)
				dict[IdWidget.IdentifierTypesArgName] = String.Join(" ", IdentifierTypes.ToArray());

			// An empty Databases sequence is skipped like null; values are joined with commas, so
			// {1, 2} becomes DBS=1,2, whereas the list properties above are joined with spaces.
			if (this.Databases != null && this.Databases.Any())
			{
				var dbss = String.Join(",", Databases);
				dict[IdWidget.DBSArgName] = dbss;
			}

			if (!String.IsNullOrEmpty(this.IdentifierResolutionType))
				dict[IdWidget.IdentifierResolutionTypeArgsName] = this.IdentifierResolutionType;

			var args = dict.Select(kv => String.Format(CultureInfo.InvariantCulture, "{0}={1}", kv.Key, kv.Value)).ToArray();
			// Arguments are applied before the identifiers and other settings are pushed to the
			// widget.
			widget.SetArgs(args);

			if (this.WatermarkText != null)
				widget.SetDefaultWidgetText(this.WatermarkText);

			// The primary-only filter is added when IsTypeAheadPrimaryOnly is true.
			if (this.IsTypeAheadPrimaryOnly == true)
				widget.SetTypeaheadAdditionalParams(IdWidget.TypeAheadPrimaryOnlyArgValue);

			if (this.ToolTip != null)
				widget.SetTooltip(this.ToolTip.ToString());
			if (this.LocalExchange != null)
				widget.SetLocalExchange(this.LocalExchange);

			if (this.Identifiers.All.Any() == true)
				widget.SetIdentsArray(this.Identifiers.All.ToList());

			if (this.Identifiers.Current != null)
				widget.AddIdentsStr(this.Identifiers.Current, null);

			if (this.OverrideLookup && this.LookupMenuItems != null)
				widget.UpdateBenchMarkMenu(this.LookupMenuItems.ToList());

			this.AttachWidgetEventHandlers(widget);
			// Reads back what the widget now holds and assigns it to Identifiers; on the first
			// build _IsInitialized is still false, so OnIdentifiersChanged returns without pushing
			// to the widget or raising IdentifiersChanged.
			this.SynchronizeIdentifiersFromWidget(widget);
			this._NeedsInitialization = false;
		}

		private void AttachWidgetEventHandlers(IDWidgetWPFControl widget)
		{
			widget.ClearedWidget += this.OnWidgetCleared;
			widget.IdentifierChanged += this.OnWidgetIdentifiersChanged;
			widget.UseMultipleIdsChanged += this.OnWidgetUseMultipleIdsChanged;
		}

		private void DetachWidgetEventHandlers(IDWidgetWPFControl widget)
		{
			widget.ClearedWidget -= this.OnWidgetCleared;
			widget.IdentifierChanged -= this.OnWidgetIdentifiersChanged;
			widget.UseMultipleIdsChanged -= this.OnWidgetUseMultipleIdsChanged;
		}

		/// <summary>
		/// This method handles the <see cref="UIElement.ToolTip"/> property.
		/// </summary>
		protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
		{
			base.OnPropertyChanged(e);
			// Only ToolTip changes after the first build are forwarded; a null tooltip rebuilds
			// the widget, which then skips SetTooltip, while a non-null value is passed in its
			// string form.
			if (ReferenceEquals(e.Property, FrameworkElement.ToolTipProperty) && _IsInitialized)
			{
				var newValue = this.ToolTip == null ? null : this.ToolTip.ToString();
				if (newValue == null)
					this.ReinitializeWidget();
				else
					this.Widget.SetTooltip(newValue);
			}
		}
	}
}
