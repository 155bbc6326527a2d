using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Interop.MidaTia;
using SyneTia;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
	/// <summary>
	/// IdWidget provides a WPF wrapper around the native Identifier Widget
	/// </summary>
	public partial class IdWidget
	{
		/// <summary>Gives focus to the idwidget textbox.</summary>
		public void SetFocus()
		{
			if (Widget != null && Widget.IsInitialized)
				Widget.SetFocus(true);
		}

		/// <summary>Sets the widget to take focus when visible.</summary>
		public void TakeFocusWhenVisible()
		{
			if (Widget != null && Widget.IsInitialized)
				Widget.TakeFocusWhenVisible();
		}

		/// <summary>Gives focus to the idwidget when its keyboard focus becomes enabled.</summary>
		public void TakeFocusWhenEnabled()
		{
			if (Widget != null && Widget.IsInitialized)
				Widget.TakeFocusWhenEnabled();
		}

		#region Widget Selection API
		private IMidaTia _SelectionApi;

		private IMidaTia SelectionApi
		{
			get
			{
				// The selection API is created lazily and seeded with the local exchange once;
				// later exchange changes push new args in OnLocalExchangeChanged instead of here.
				if (this._SelectionApi == null)
				{
					this._SelectionApi = new MidaTiaClass();
					if (LocalExchange != null)
					{
						string arg = String.Format(CultureInfo.InvariantCulture, "{0}={1}",
							LocalExchangeArgName, this.LocalExchange);
						this._SelectionApi.SetArgs(new string[] { arg });
					}
				}
				return this._SelectionApi;
			}
		}
		#endregion // Widget Selection API

		#region Selection mode

		/// <summary>
		/// SelectionMode DependencyProperty. Defaults to Single. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty SelectionModeProperty = DependencyProperty.Register(
			"SelectionMode", typeof(IdentifierSelectionMode), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: IdentifierSelectionMode.Single,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnSelectionModeChanged(e)
		));

		/// <summary>
		/// The IdentifierSelectionMode that the widget should apply.
		/// </summary>
		public IdentifierSelectionMode SelectionMode
		{
			get { return (IdentifierSelectionMode)GetValue(SelectionModeProperty); }
			set { SetValue(SelectionModeProperty, value); }
		}

		/// <summary>
		/// Switching mode sends the new state to the native widget first, then reshapes Identifiers
		/// so the active set matches the mode; assigning Identifiers runs coercion and raises
		/// IdentifiersChanged.
		/// </summary>
		private void OnSelectionModeChanged(DependencyPropertyChangedEventArgs e)
		{
			// DP-changed callbacks and coerce-value callbacks can be invoked before InitializationComplete is called. Wait to run
			// any initialization-specific code until we're initialized.
			if (!this._IsInitialized)
				return;

			var newMode = (IdentifierSelectionMode)e.NewValue;
			switch (newMode)
			{
				case IdentifierSelectionMode.Single:
					Widget.RunCommand(string.Format(CultureInfo.InvariantCulture, "{0}={1}",
						IdWidget.SetMultiIdModeArgName, "FALSE"));
					break;
				case IdentifierSelectionMode.Multiple:
					Widget.RunCommand(string.Format(CultureInfo.InvariantCulture, "{0}={1}",
						IdWidget.SetMultiIdModeArgName, "TRUE"));
					break;
			}

			// If we've got more than one active identifier and we're switching to Single selection mode,
			// make the first identifier active and notify any clients of a change. All identifiers are maintained.
			if (newMode == IdentifierSelectionMode.Single && Identifiers.Active.Count > 1)
			{
				var first = this.Identifiers.Active.First();
				var active = new[] { first };
				this.Identifiers = new IdentifierCollection(current: first, active: active, all: Identifiers.All);
			}

			// Or if we have more than one identifier and we're switching to Multiple selection mode, all identifiers become active
			// and the first one becomes current.
			if (newMode == IdentifierSelectionMode.Multiple && Identifiers.All.Count > 1)
			{
				this.Identifiers = new IdentifierCollection(current: Identifiers.All.First(), active: Identifiers.All, all: Identifiers.All);
			}
		}

		/// <summary>
		/// Raised when the user toggles multi-id mode from the widget's menu; the assignment
		/// re-enters OnSelectionModeChanged, which sends the same state back to the widget.
		/// </summary>
		private void OnWidgetUseMultipleIdsChanged(object sender, _DLorraNexEvents_UseMultipleIdsChangedEvent e)
		{
			SelectionMode = e.@checked ? IdentifierSelectionMode.Multiple : IdentifierSelectionMode.Single;
		}

		#endregion // Selection mode

		#region Identifiers
		// Backing field for some identifier change notifications - Order is important with respect to the IdentifiersChanged event
		// and this is potentially easier to (mis)manage than critical sections
		private IdentifiersChangedSource _IdChangeSource = IdentifiersChangedSource.Other;

		/// <summary>
		/// Identifiers DependencyProperty. Must not be null. Binds TwoWay by default. 
		/// </summary>
		public static readonly DependencyProperty IdentifiersProperty = DependencyProperty.Register(
			"Identifiers", typeof(IdentifierCollection), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: IdentifierCollection.Empty, 
				flags: FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIdentifiersChanged(e),
				coerceValueCallback: (d, v) => ((IdWidget)d).CoerceIdentifiers(v)
		));

		/// <summary>Gets/sets the active identifiers. Must not be null.</summary>
		public IdentifierCollection Identifiers
		{
			get { return (IdentifierCollection)this.GetValue(IdentifiersProperty); }
			set { this.SetValue(IdentifiersProperty, value); }
		}

		/// <summary>Notifies when the result of this IdWidget is changed.</summary>
		public event EventHandler<IdentifiersChangedEventArgs> IdentifiersChanged;

		/// <summary>
		/// The change source is read and reset before the initialization check, so a source set for
		/// one change never leaks into a later, unrelated change even when this one is ignored.
		/// </summary>
		private void OnIdentifiersChanged(DependencyPropertyChangedEventArgs e)
		{
			var changeSource = _IdChangeSource;
			_IdChangeSource = IdentifiersChangedSource.Other;

			if (this._IsInitialized == false)
			{
				return;
			}

			IdentifierCollection oldValue = (IdentifierCollection)e.OldValue;
			IdentifierCollection newValue = (IdentifierCollection)e.NewValue;

			// Equal collections mean nothing to push to the widget and no event to raise, which
			// keeps a widget-driven change from echoing back into the widget.
			if (object.Equals(oldValue, newValue))
				return;

			// The full list is set before the current identifier is added, so the current one ends
			// up shown on top of the complete list.
			this.Widget.SetIdentsArray(newValue.All.ToList());
			this.Widget.AddIdentsStr(newValue.Current, null);

			var handler = this.IdentifiersChanged;
			if (handler != null)
			{
				var args = new IdentifiersChangedEventArgs(oldValue, newValue, changeSource);
				handler(this, args);
			}
		}

		/// <summary>
		/// Method to coerce <see cref="Identifiers"/>. Resolves the identifiers and enforces selection mode. Note that some identifiers
		/// may not resolve.
		/// </summary>
		/// <param name="baseValue"></param>
		/// <returns></returns>
		private object CoerceIdentifiers(object baseValue)
		{
			var identifiers = (IdentifierCollection)baseValue;
			// Null and Empty both coerce to Empty, so the property never holds null.
			if (identifiers == null || identifiers.Equals(IdentifierCollection.Empty))
				return IdentifierCollection.Empty;

			IEnumerable<string> active = identifiers.Active;
			// In Single mode only the first active identifier is kept, e.g. an Active of [A, B, C]
			// becomes [A].
			if (this.SelectionMode == IdentifierSelectionMode.Single && identifiers.Active.Count > 1)
				active = active.Take(1);

			// Current stays the empty string when none was given;
			// ReresolveIdentifiersForNewLocalExchange uses null for the same case.
			string current = String.Empty;
			if (!String.IsNullOrEmpty(identifiers.Current))
				current = ResolveIdentifiers(new[] { identifiers.Current })[0];

			var activeIds = ResolveIdentifiers(active);
			var allIds = ResolveIdentifiers(identifiers.All);
			return new IdentifierCollection(current, activeIds, allIds);
		}

		/// <summary>
		/// The shared selection API is used as scratch space: values are set, read back resolved
		/// and cleared, so the next call starts empty. The result is assumed to come back as a
		/// string array of the same length; index 0 is read for a single input.
		/// </summary>
		private string[] ResolveIdentifiers(IEnumerable<string> identifiers)
		{
			this.SelectionApi.SetValues(identifiers.ToArray());
			this.SelectionApi.GetAllValues(out Object identifiersArray);
			this.SelectionApi.ClearAllValues();
			return (string[])identifiersArray;
		}

		/// <summary>
		/// Synchronize the identifiers property after some user-initiated change in the widget.
		/// </summary>
		private void SynchronizeIdentifiersFromWidget(IDWidgetWPFControl widget)
		{
			var current = widget.GetCurrentIdent();
			var all = widget.GetAllIdents();

			IdentifierCollection identifiers;
			if (SelectionMode == IdentifierSelectionMode.Multiple)
				identifiers = new IdentifierCollection(current: current, all: all, active: all);
			else if (String.IsNullOrEmpty(current))
				identifiers = IdentifierCollection.Empty;
			else
				identifiers = new IdentifierCollection(current: current, all: all, active: new[] { current });
			this.Identifiers = identifiers;
		}

		private void OnWidgetIdentifiersChanged(object sender, _DLorraNexEvents_IdentifierChangedEvent e)
		{
			// Throws unless LocalExchange and ParentHwnd are set, so a user edit is never
			// synchronized without them; the clear handler does not check.
			VerifyReadyForUse();
			// The source must be set before the assignment below, because OnIdentifiersChanged
			// reads and resets it.
			this._IdChangeSource = IdentifiersChangedSource.UserModified;
			this.SynchronizeIdentifiersFromWidget(Widget);
		}

		private void OnWidgetCleared(object sender, EventArgs e)
		{
			this._IdChangeSource = IdentifiersChangedSource.UserCleared;
			this.SynchronizeIdentifiersFromWidget(Widget);
		}

		/// <summary>
		/// Ensures that the properties required by the widget have been set.
		/// </summary>
		private void VerifyReadyForUse()
		{
			if (String.IsNullOrEmpty(this.LocalExchange))
				throw new InvalidOperationException("IdWidget requires local exchange to be set.");
			if (IntPtr.Zero == this.ParentHwnd)
				throw new InvalidOperationException("IdWidget requires parent HWND to be set.");
		}
		#endregion // Identifiers

		#region IdentifierTypes

		/// <summary>
		/// IdentifierTypes DependencyProperty. Initial value is null. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IdentifierTypesProperty = DependencyProperty.Register(
			"IdentifierTypes", typeof(IEnumerable<string>), typeof(IdWidget),
			new FrameworkPropertyMetadata(defaultValue: null,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIdentifierTypesChanged(e)));
		/// <summary>
		/// A sequence of strings, each one representing identifier type to include in search.
		/// </summary>
		/// <example>
		/// <code>
		/// identWidget.IdentifierTypes = new[] { "sedol", "isin" };
		/// </code>
		/// </example>
		[System.ComponentModel.TypeConverter(typeof(IdentifierTypesXamlTypeConverter))]
		public IEnumerable<string> IdentifierTypes
		{
			get { return (IEnumerable<string>)this.GetValue(IdentifierTypesProperty); }
			set { this.SetValue(IdentifierTypesProperty, value); }
		}

		private void OnIdentifierTypesChanged(DependencyPropertyChangedEventArgs e)
		{
			var oldValue = (IEnumerable<string>)e.OldValue;
			var newValue = (IEnumerable<string>)e.NewValue;
			// Reference inequality alone would rebuild the widget for a new array with the same
			// contents; SequenceEqual skips that case. A change to or from null always rebuilds.
			var shouldUpdate = oldValue != newValue;
			if (oldValue != null && newValue != null)
				shouldUpdate = shouldUpdate && !oldValue.SequenceEqual(newValue);
			if (shouldUpdate)
				this.ReinitializeWidget();
		}

		/// <summary>
		/// Converts between a space- or comma-separated string and a sequence of identifier types.
		/// </summary>
		internal class IdentifierTypesXamlTypeConverter : TypeConverter
		{
			public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
			{
				if (sourceType == typeof(string))
					return true;
				return base.CanConvertFrom(context, sourceType);
			}

			public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
			{
				var text = value as string;
				// Splits on single spaces and commas without dropping empty entries, so "sedol,
				// isin" yields "sedol", "", "isin".
				if (text != null)
					return text.Split(new[] { ' ', ',' });
				return base.ConvertFrom(context, culture, value);
			}

			public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
			{
				if (destinationType == typeof(string))
					return true;
				return base.CanConvertTo(context, destinationType);
			}

			public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
			{
				if (destinationType == typeof(string))
					return String.Join(" ", ((IEnumerable<string>)value).ToArray());
				return base.ConvertTo(context, culture, value, destinationType);
			}
		}
		#endregion // IdentifierTypes

		#region Databases

		/// <summary>
		/// Databases DependencyProperty. Initial value is null. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty DatabasesProperty = DependencyProperty.Register(
			"Databases", typeof(IEnumerable<int>), typeof(IdWidget), new FrameworkPropertyMetadata(
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnDatabasesChanged(e)
		));

		/// <summary>
		/// Collection of DBS numbers identifying sequence order to return results from multiple databases. Returns the first database's result.
		/// </summary>
		/// <value>Initial value is null.</value>
		public IEnumerable<int> Databases
		{
			get { return (IEnumerable<int>)GetValue(DatabasesProperty); }
			set { SetValue(DatabasesProperty, value); }
		}

		private void OnDatabasesChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // Databases

		#region IsTypeAheadPrimaryOnly

		/// <summary>
		/// IsTypeAheadPrimaryOnly DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IsTypeAheadPrimaryOnlyProperty = DependencyProperty.Register(
			"IsTypeAheadPrimaryOnly", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnTypeAheadPrimaryOnlyChanged(e)
		));

		/// <summary>
		///  If true only equity primary issues are resolved. If false equity and equity issues can resolve.
		/// </summary>
		public bool IsTypeAheadPrimaryOnly
		{
			get { return (bool)GetValue(IsTypeAheadPrimaryOnlyProperty); }
			set { SetValue(IsTypeAheadPrimaryOnlyProperty, value); }
		}

		private void OnTypeAheadPrimaryOnlyChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // IsTypeAheadPrimaryOnly

		#region IdentifierResolutionType

		/// <summary>
		/// IdentifierResolutionType DependencyProperty. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IdentifierResolutionTypeProperty = DependencyProperty.Register(
			"IdentifierResolutionType", typeof(string), typeof(IdWidget), new FrameworkPropertyMetadata(
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIdentifierResolutionTypeChanged(e)
		));

		/// <summary>
		///  Provides options for resolving the selected identifier.
		/// </summary>
		public string IdentifierResolutionType
		{
			get { return (string)this.GetValue(IdentifierResolutionTypeProperty); }
			set { this.SetValue(IdentifierResolutionTypeProperty, value); }
		}

		private void OnIdentifierResolutionTypeChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // IdentifierResolutionType

		#region WidgetType

		/// <summary>
		/// WidgetType DependencyProperty. Defaults to Standard. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty WidgetTypeProperty = DependencyProperty.Register(
			"WidgetType", typeof(IdWidgetType), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: IdWidgetType.Standard,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnWidgetTypeChanged(e),
				coerceValueCallback: (d, v) => ((IdWidget)d).CoerceWidgetType(v)
		));

		/// <summary>
		/// Determines the style of the widget that will be produced. If not set, <see cref="IdWidgetType.Standard"/> is assumed.
		/// </summary>
		/// <value>Initial value is Standard.</value>
		public IdWidgetType WidgetType
		{
			get { return (IdWidgetType)this.GetValue(WidgetTypeProperty); }
			set { this.SetValue(WidgetTypeProperty, value); }
		}

		private void OnWidgetTypeChanged(DependencyPropertyChangedEventArgs e)
		{
			var oldValue = (IdWidgetType)e.OldValue;
			var newValue = (IdWidgetType)e.NewValue;
			if (oldValue != newValue)
			{
				this.ReinitializeWidget();
			}
		}

		private object CoerceWidgetType(object value)
		{
			// Null falls back to Standard, so WidgetType.Id is always readable during
			// initialization.
			var widgetType = value as IdWidgetType;
			return widgetType ?? IdWidgetType.Standard;
		}
		#endregion // WidgetType

		#region ParentHwnd

		/// <summary>
		/// ParentHwnd DependencyProperty. Defaults to zero. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty ParentHwndProperty = DependencyProperty.Register(
			"ParentHwnd", typeof(IntPtr), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: IntPtr.Zero,
				propertyChangedCallback: (s, e) => ((IdWidget)s).OnParentHwndChanged(e)
		));

		/// <summary>
		/// The Hwnd of the parent Window. This is a required property. This is used to resolve the width of the IdWidget popup.
		/// </summary>
		public IntPtr ParentHwnd
		{
			get { return (IntPtr)GetValue(ParentHwndProperty); }
			set { SetValue(ParentHwndProperty, value); }
		}

		private void OnParentHwndChanged(DependencyPropertyChangedEventArgs e)
		{
			// DP-changed callbacks and coerce-value callbacks can be invoked before InitializationComplete is called. Wait to run
			// any initialization-specific code until we're initialized.
			if (!this._IsInitialized) return;

			// The new handle is sent as its decimal text, the same form InitializeWidget uses.
			this.Widget.RunCommand(String.Format(CultureInfo.InvariantCulture, "{0}={1}",
				IdWidget.ParentHwndArgName, e.NewValue.ToString()));
		}
		#endregion // ParentHwnd

		#region IsPortfolioCompositingEnabled

		/// <summary>
		/// IsPortfolioCompositingEnabled DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IsPortfolioCompositingEnabledProperty = DependencyProperty.Register(
			"IsPortfolioCompositingEnabled", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIsPortfolioCompositingEnabledChanged(e)
		));

		/// <summary>
		/// Specifies whether the widget supports constructing portfolios from two or more identifiers separated by + or -. 
		/// </summary>
		public bool IsPortfolioCompositingEnabled
		{
			get { return (bool)GetValue(IsPortfolioCompositingEnabledProperty); }
			set { SetValue(IsPortfolioCompositingEnabledProperty, value); }
		}

		private void OnIsPortfolioCompositingEnabledChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // IsPortfolioCompositingEnabled

		#region IsScreeningEnabled

		/// <summary>
		/// IsScreeningEnabled DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IsScreeningEnabledProperty = DependencyProperty.Register(
			"IsScreeningEnabled", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIsScreeningEnabledChanged(e)
		));

		/// <summary>
		/// If true, enables context menu entries for opening Universe Builder and Lookup dialogs.
		/// </summary>
		public bool IsScreeningEnabled
		{
			get { return (bool)GetValue(IsScreeningEnabledProperty); }
			set { SetValue(IsScreeningEnabledProperty, value); }
		}

		private void OnIsScreeningEnabledChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // IsScreeningEnabled

		#region IsCompositeCreationEnabled

		/// <summary>
		/// IsCompositeCreationEnabled DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IsCompositeCreationEnabledProperty = DependencyProperty.Register(
			"IsCompositeCreationEnabled", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIsCompositeCreationEnabledChanged(e)
		));

		/// <summary>
		/// If true, enables the ID Composite Builder menu option in the context menu.
		/// </summary>
		/// <value>Initial value is false.</value>
		public bool IsCompositeCreationEnabled
		{
			get { return (bool)GetValue(IsCompositeCreationEnabledProperty); }
			set { SetValue(IsCompositeCreationEnabledProperty, value); }
		}

		private void OnIsCompositeCreationEnabledChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // IsCompositeCreationEnabled

		#region ShowIdentifiersOnly

		/// <summary>
		/// ShowIdentifiersOnly DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty ShowIdentifiersOnlyProperty = DependencyProperty.Register(
			"ShowIdentifiersOnly", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIdentifiersOnlyChanged(e)
		));

		/// <summary>
		/// If true, this control will resolve identifiers only. If false, portfolios and indices will be available as options.
		/// </summary>
		public bool ShowIdentifiersOnly
		{
			get { return (bool)GetValue(ShowIdentifiersOnlyProperty); }
			set { SetValue(ShowIdentifiersOnlyProperty, value); }
		}

		private void OnIdentifiersOnlyChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // ShowIdentifiersOnly

		#region IsPorfolioOrderReversed

		/// <summary>
		/// IsPorfolioOrderReversed DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IsPorfolioOrderReversedProperty = DependencyProperty.Register(
			"IsPorfolioOrderReversed", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIsPorfolioOrderReversedChanged(e)
		));

		/// <summary>
		/// If true, the widget reverses the order of portfolio identifiers.
		/// </summary>
		public bool IsPorfolioOrderReversed
		{
			get { return (bool)GetValue(IsPorfolioOrderReversedProperty); }
			set { SetValue(IsPorfolioOrderReversedProperty, value); }
		}

		private void OnIsPorfolioOrderReversedChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // IsPorfolioOrderReversed

		#region IsSortMenuEnabled

		/// <summary>
		/// IsSortMenuEnabled DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IsSortMenuEnabledProperty = DependencyProperty.Register(
			"IsSortMenuEnabled", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIsSortMenuEnabledChanged(e)
		));

		/// <summary>
		/// If true, enables context menu entry for specifying the sort order of composited PORTFIN identifiers.
		/// </summary>
		public bool IsSortMenuEnabled
		{
			get { return (bool)GetValue(IsSortMenuEnabledProperty); }
			set { SetValue(IsSortMenuEnabledProperty, value); }
		}

		private void OnIsSortMenuEnabledChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // IsSortMenuEnabled

		#region CanUserChangeSelectionMode

		/// <summary>
		/// CanUserChangeSelectionMode DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty CanUserChangeSelectionModeProperty = DependencyProperty.Register(
			"CanUserChangeSelectionMode", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnCanUserChangeSelectionModeChanged(e)
		));

		/// <summary>
		/// If true, enables context menu entry for toggling between single and multiple identifier selection. If false, this option doesn't appear.
		/// </summary>
		public bool CanUserChangeSelectionMode
		{
			get { return (bool)GetValue(CanUserChangeSelectionModeProperty); }
			set { SetValue(CanUserChangeSelectionModeProperty, value); }
		}

		private void OnCanUserChangeSelectionModeChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // CanUserChangeSelectionMode

		#region IsCategoryGroupingEnabled

		/// <summary>
		/// IsCategoryGroupingEnabled DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty IsCategoryGroupingEnabledProperty = DependencyProperty.Register(
			"IsCategoryGroupingEnabled", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnIsCategoryGroupingEnabledChanged(e)
		));

		/// <summary>
		///  If true, enables context menu entry for toggling between category-based grouping selection for portfolios. If false, this option doesn't appear.
		/// </summary>
		public bool IsCategoryGroupingEnabled
		{
			get { return (bool)GetValue(IsCategoryGroupingEnabledProperty); }
			set { SetValue(IsCategoryGroupingEnabledProperty, value); }
		}

		private void OnIsCategoryGroupingEnabledChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // IsCategoryGroupingEnabled

		#region WatermarkText

		/// <summary>
		/// WatermarkText DependencyProperty. Defaults to null. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty WatermarkTextProperty = DependencyProperty.Register(
			"WatermarkText", typeof(string), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: null, 
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnWatermarkTextChanged(e)
		));

		/// <summary>
		/// Sets the default grayed out text.
		/// </summary>
		/// <value>Default value is null.</value>
		public string WatermarkText
		{
			get { return (string)this.GetValue(WatermarkTextProperty); }
			set { this.SetValue(WatermarkTextProperty, value); }
		}

		private void OnWatermarkTextChanged(DependencyPropertyChangedEventArgs e)
		{
			if (!this._IsInitialized)
				return;

			var text = (string)e.NewValue;
			// Null cannot be sent to clear the text, so the widget is rebuilt without a watermark
			// instead.
			if (text == null)
				ReinitializeWidget();
			else
				this.Widget.SetDefaultWidgetText(text);
		}
		#endregion // WatermarkText

		#region Typeahead includes/excludes

		/// <summary>
		/// TypeaheadIncludes DependencyProperty. Defaults to null. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty TypeaheadIncludesProperty = DependencyProperty.Register(
			"TypeaheadIncludes", typeof(IEnumerable<string>), typeof(IdWidget), new FrameworkPropertyMetadata(
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnTypeaheadIncludesChanged(e)
		));

		/// <summary>
		/// IDWidget index inclusion filters if required. 
		/// </summary>
		public IEnumerable<string> TypeaheadIncludes
		{
			get { return (IEnumerable<string>)GetValue(TypeaheadIncludesProperty); }
			set { SetValue(TypeaheadIncludesProperty, value); }
		}

		private void OnTypeaheadIncludesChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}

		/// <summary>
		/// TypeAheadExcludes DependencyProperty. Defaults to null. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty TypeaheadExcludesProperty = DependencyProperty.Register(
			"TypeaheadExcludes", typeof(IEnumerable<string>), typeof(IdWidget), new FrameworkPropertyMetadata(
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnTypeaheadExcludesChanged(e)
		));

		/// <summary>
		/// IDWidget index exclusion filters if required.
		/// </summary>
		public IEnumerable<string> TypeaheadExcludes
		{
			get { return (IEnumerable<string>)GetValue(TypeaheadExcludesProperty); }
			set { SetValue(TypeaheadExcludesProperty, value); }
		}

		private void OnTypeaheadExcludesChanged(DependencyPropertyChangedEventArgs e)
		{
			this.ReinitializeWidget();
		}
		#endregion // Typeahead includes/excludes

		#region LookupMenuItems and OverrideLookup

		/// <summary>
		/// LookupMenuItems DependencyProperty. Defaults to null. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty LookupMenuItemsProperty = DependencyProperty.Register(
			"LookupMenuItems", typeof(MenuItemCollection), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: null,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnLookupMenuItemsChanged(e)
		));

		/// <summary>
		/// Entries to populate the widget's Lookup menu. Only used if <see cref="OverrideLookup"/> is true.
		/// </summary>
		public MenuItemCollection LookupMenuItems
		{
			get { return (MenuItemCollection)this.GetValue(LookupMenuItemsProperty); }
			set { this.SetValue(LookupMenuItemsProperty, value); }
		}

		/// <summary>
		/// OverrideLookup DependencyProperty. Defaults to false. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty OverrideLookupProperty = DependencyProperty.Register(
			"OverrideLookup", typeof(bool), typeof(IdWidget), new FrameworkPropertyMetadata(
				defaultValue: false,
				propertyChangedCallback: (d, e) => ((IdWidget)d).OnOverrideLookupChanged(e)
		));

		/// <summary>
		///  Override the widget's default Lookup Dialog. Use LookupMenuItems to specify a custom Lookup menu.
		/// </summary>
		public bool OverrideLookup
		{
			get { return (bool)this.GetValue(OverrideLookupProperty); }
			set { this.SetValue(OverrideLookupProperty, value); }
		}

		private void OnOverrideLookupChanged(DependencyPropertyChangedEventArgs e)
		{
			this.UpdateWidgetMenu();
		}

		private void OnLookupMenuItemsChanged(DependencyPropertyChangedEventArgs e)
		{
			// The collection's own changes are followed too: the handler moves from the old
			// collection to the new one so edits to the items refresh the menu.
			var oldCollection = (MenuItemCollection)e.OldValue;
			if (oldCollection != null)
				oldCollection.CollectionChanged -= this.OnLookupMenuItemsChanged;
			var newCollection = (MenuItemCollection)e.NewValue;
			if (newCollection != null)
				newCollection.CollectionChanged += this.OnLookupMenuItemsChanged;
			this.UpdateWidgetMenu();
		}

		private void OnLookupMenuItemsChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			this.UpdateWidgetMenu();
		}

		private void UpdateWidgetMenu()
		{
			// Passing null restores the widget's default lookup menu.
			if (OverrideLookup && LookupMenuItems != null)
				this.Widget.UpdateBenchMarkMenu(LookupMenuItems.ToList());
			else
				this.Widget.UpdateBenchMarkMenu(null);
		}
		#endregion // LookupMenuItems

		#region LocalExchange

		/// <summary>
		/// LocalExchange DependencyProperty. Does not bind by default. 
		/// </summary>
		public static readonly DependencyProperty LocalExchangeProperty = DependencyProperty.Register(
			"LocalExchange", typeof(string), typeof(IdWidget), new FrameworkPropertyMetadata(
				propertyChangedCallback: (s, e) => ((IdWidget)s).OnLocalExchangeChanged(e)
		));

		/// <summary>
		/// Defines how ids are resolved and locale for the user messages. Format is <code>exchange:help locale</code>. Eg: "USXNAS:US"
		/// </summary>
		public string LocalExchange
		{
			get { return (string)GetValue(LocalExchangeProperty); }
			set { SetValue(LocalExchangeProperty, value); }
		}

		private void OnLocalExchangeChanged(DependencyPropertyChangedEventArgs e)
		{
			// DP-changed callbacks and coerce-value callbacks can be invoked before InitializationComplete is called. Wait to run
			// any initialization-specific code until we're initialized.
			if (!this._IsInitialized)
				return;

			// As with the watermark, a null exchange is cleared by rebuilding the widget.
			var value = (string)e.NewValue;
			if (value == null)
				ReinitializeWidget();
			else
				this.Widget.SetLocalExchange(value);

			// We store a separate instance of the selection API with args since changing the arg after the selection API has processed values doesn't
			// always work.
			if (value == null)
				this._SelectionApi = new MidaTiaClass();
			else
			{
				string arg = String.Format(CultureInfo.InvariantCulture, "{0}={1}",
					IdWidget.LocalExchangeArgName, value);
				this._SelectionApi = new MidaTiaClass();
				this._SelectionApi.SetArgs(new string[] { arg });
			}

			// Resolve the identifiers with the new local exchange if needed
			ReresolveIdentifiersForNewLocalExchange();
		}

		/// <summary>
		/// Re-resolves every stored identifier against the new exchange and tags the resulting
		/// change as LocalExchangeChanged. The source is reset afterwards in case the assignment
		/// raised no change, so it does not stick to the next one.
		/// </summary>
		private void ReresolveIdentifiersForNewLocalExchange()
		{
			this._IdChangeSource = IdentifiersChangedSource.LocalExchangeChanged;

			string current = null;
			if (!String.IsNullOrEmpty(Identifiers.Current))
				current = ResolveIdentifiers(new[] { Identifiers.Current })[0];

			var activeIds = ResolveIdentifiers(Identifiers.Active);
			var allIds = ResolveIdentifiers(Identifiers.All);
			Identifiers = new IdentifierCollection(current, activeIds, allIds);
			this._IdChangeSource = IdentifiersChangedSource.Other;
		}
		#endregion // LocalExchange

		#region Dialog-related

		/// <summary>
		/// Launches the Identifier Lookup user control. Has no effect if <see cref="IsScreeningEnabled"/> is false.
		/// </summary>
		public void LaunchIdentifierLookup()
		{
			// These commands are sent whatever the screening setting; the widget decides whether
			// to open anything.
			this.Widget.RunCommand("LAUNCH_DLG=IL");
		}

		/// <summary>
		/// Launches the Equity Universe Builder as an extent screening tool. Has no effect if <see cref="IsScreeningEnabled"/> is false.
		/// </summary>
		public void LaunchEquityUniverseBuilder()
		{
			this.Widget.RunCommand("LAUNCH_DLG=UB_EQUITY");
		}

		/// <summary>
		/// Launches the Debt Universe Builder as an extent screening tool. Has no effect if <see cref="IsScreeningEnabled"/> is false.
		/// </summary>
		public void LaunchDebtUniverseBuilder()
		{
			this.Widget.RunCommand("LAUNCH_DLG=UB_DEBT");
		}

		/// <summary>
		/// Launches the Equity Composite Builder as an extent screening tool. Has no effect if <see cref="IsScreeningEnabled"/> is false.
		/// </summary>
		public void LaunchEquityCompositeBuilder()
		{
			this.Widget.RunCommand("LAUNCH_DLG=COMPOS_EQUITY");
		}

		/// <summary>
		/// Launches the Debt Composite Builder as an extent screening tool. Has no effect if <see cref="IsScreeningEnabled"/> is false.
		/// </summary>
		public void LaunchDebtCompositeBuilder()
		{
			this.Widget.RunCommand("LAUNCH_DLG=COMPOS_DEBT");
		}
		#endregion // Dialog-related
	}
}
