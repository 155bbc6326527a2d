/*
 * A WPF window for series analysis, built on a view model that becomes its DataContext. Initialize
 * connects the formula bar, the identifier lookup widget and the column list, so that lookups turn
 * into Identifier objects added to the view model with the current formula. The date pickers,
 * Base100 handlers and descending-order swap all edit the view model's settings. The shared
 * disablePeriodSliceChange flag makes OnDateChange ignore date changes the code makes itself.
 * SAColumn pairs an identifier with a formula and builds its display label and tooltip.
 */
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI;
using BelreVo.QRLib.UI.Controls;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace QuickReportUI
{
	/// <summary>
	/// Interaction logic for SA_dialog.xaml
	/// </summary>
	partial class SA_dialog : System.Windows.Window
	{
		public SA_dialog()
		{
			InitializeComponent();
			// With null arguments Initialize returns after its null checks, so this window gets no
			// view model, DataContext or event handlers.
			Initialize(null, null, null);
		}

		public SA_dialog(OptSeriesAnalysis optSeriesAnalysis_, BelreVo.QRLib.Report.InvokeMode invokeMode, WidgetControllerSettings controllersettings)
		{
			InitializeComponent();
			Initialize(optSeriesAnalysis_, invokeMode, controllersettings);
		}

		private void Initialize(OptSeriesAnalysis optSeriesAnalysis_, BelreVo.QRLib.Report.InvokeMode invokeMode, WidgetControllerSettings controllersettings_)
		{
			if (optSeriesAnalysis_ != null && optSeriesAnalysis_.settings != null)
			{
				// The settings' FQL mode is converted into the widget mode before the formula bar
				// is given these controller settings.
				controllersettings_.Mode = FQLModeTools.FQLModeToWidgetMode(optSeriesAnalysis_.settings.fqlMode);
			}

			if (optSeriesAnalysis_ == null)
				return;

			// These remote-call parameters are also captured by the lookup handler below, for
			// fetching names of peer indexes.
			var param = new RemoteFctParams(optSeriesAnalysis_.usefuelservice);
			formulaBar.Initialize(this, controllersettings_, "SA_externalArguments", new List<string>() { "currency" , "date", "sdate", "edate" }, param, "SA_referencelookup", "SA_controllersettings");
			this.dldToCtrl.Init(optSeriesAnalysis_);
			// The "SA_idlookup" config is read as a JSON object of string pairs; the "{}" default
			// yields an empty dictionary.
			idlookup.SetArgs(JsonConvert.DeserializeObject<Dictionary<string, string>>(Repository.Instance.GetConfig("SA_idlookup", "{}")));
			idlookup.SetHintText("Type here to add an identifier for the item selected in the Formula Workspace");

			SA_ViewModel vm = new SA_ViewModel(optSeriesAnalysis_, invokeMode, this);

			// Loading, the title and the date-picker subscriptions wait for Loaded, and the
			// handlers are attached only after Load returns, so date changes raised during Load
			// itself reach no handler.
			this.Loaded += delegate (object o, RoutedEventArgs e)
			{
				vm.Load(optSeriesAnalysis_);

                // Set the topleft item on SA dialog when it opens initially.
                if (optSeriesAnalysis_.LsColumn.Count > 0)
				{
					// For example, a first column whose identifier is named X gives the title
					// "Series Analysis on X".
					vm.Identifier = optSeriesAnalysis_.LsColumn[0].identifier;
					this.Title = "Series Analysis on " + vm.Identifier.name;
				}
				else
					this.Title = "Series Analysis";

				datePickerMin.datePicker.SelectedDateChanged += OnDateChange;
				datePickerMax.datePicker.SelectedDateChanged += OnDateChange;
				datePickerBase100.datePicker.SelectedDateChanged += OnDateBase100Change;
			};

			formulaBar.InitInterface(vm, saColumns, saLines);

			formulaBar.CtrlrInitialized += delegate (object o, EventArgs e)
			{
				// Set the default focus to "Item 1"
				saColumns.SelectedIndex = 0;
			};

			this.DataContext = vm;

			optSeriesAnalysis_.settings.PropertyChanged += SettingsPropertyChanged;
			vm.PropertyChanged += PropertyChanged;

			this.Closing += WindowClosing;

			// Each lookup operation maps to one view-model call, and each call gets the formula
			// currently shown in the formula bar.
			idlookup.IDWEventRaised += delegate (object o, IdWidgetQR.IDWEventArgs e)
			{
				switch (e.Op)
				{
					case IdWidgetQR.IDWEventArgs.Operation.AddItem:
					case IdWidgetQR.IDWEventArgs.Operation.SwapContent:
						vm.AddItem(new Identifier() { id = e.TAItem.id, name = e.TAItem.name }, formulaBar.GetCurrentFormula(true), this);
						break;
					case IdWidgetQR.IDWEventArgs.Operation.AddContent:
						vm.AddReference(new Identifier() { id = e.TAItem.id, name = e.TAItem.name }, formulaBar.GetCurrentFormula(true), this);
						break;
					case IdWidgetQR.IDWEventArgs.Operation.AddPeersAsIndex:
						{
							// An identifier id of ABC becomes "INDEX:COMPS_ABC"; its name is
							// fetched, and it is added only if the fetched identifier is valid.
							Identifier lstComponentsAsIndex = new Identifier() { id = "INDEX:COMPS_" + e.TAItem.id };
							lstComponentsAsIndex = TAItemProperty.Fetch(ref lstComponentsAsIndex, "name", param);
							if (Identifier.IsValid(lstComponentsAsIndex))
								vm.AddItem(lstComponentsAsIndex, formulaBar.GetCurrentFormula(true), this);
						}
						break;
					case IdWidgetQR.IDWEventArgs.Operation.AddPeersConstituents:
						vm.AddReference(new Identifier() { id = "INDEX:COMPS_" + e.TAItem.id, name = e.TAItem.name }, formulaBar.GetCurrentFormula(true), this);
						break;
					case IdWidgetQR.IDWEventArgs.Operation.AddList:
						{
							// The capacity is preset to the number of selected items, which are
							// copied one to one.
							var lsIdencreated = new List<Identifier>(e.LsTAItem.Count);
							foreach (var id in e.LsTAItem)
							{
								lsIdencreated.Add(new Identifier() { id = id.id, name = id.name });
							}
							vm.AddList(lsIdencreated, formulaBar.GetCurrentFormula(true), this);
						}
						break;
					case IdWidgetQR.IDWEventArgs.Operation.ClearAll:
						// ClearAll only clears the selected identifier; this handler does not
						// touch the column list.
						vm.Identifier = null;
						break;
				}
			};

			saColumns.SelectionChanged += OnColumnChange;

			// receive notification when the drag ended within the list box itself
			saColumns.Drop += this.OnColumnDrop;
		}

		void OnColumnDrop(object sender, DragEventArgs e)
		{
			// Marking the drop handled stops it from being handled again further up, and the view
			// model then rebuilds its column list.
			e.Handled = true;
			SA_ViewModel.RefreshLsColumns();
		}

		void WindowClosing(object sender, CancelEventArgs e)
		{
			// When closing reset RefreshMode and associated counters.
			this.SA_ViewModel.OnUniniDlg();

			// fixed issue where QR crashed during the second call to RefreashHelper.
			formulaBar.Dispose();

		}

		/// <summary>
		/// Null when the parameterless constructor was used, since DataContext is then never set.
		/// </summary>
		internal SA_ViewModel SA_ViewModel
		{
			get { return this.DataContext as SA_ViewModel; }
		}

        //Get called only when user clicks "Descending Order"
        void SettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Only the descendingOrder change matters: the From and To pickers swap their bindings
			// so each shows the other end of the range.
			if (e.PropertyName != "descendingOrder")
				return;

			// Don't handle datePicker changes
			SA_ViewModel.disablePeriodSliceChange = true;

			// When values are changed, calls to SelectedDateChanged.
			// Ignore the behavior
			Binding binding1 = BindingOperations.GetBinding(datePickerMin, DatePickerIPO.SelectedDateProperty);		// Binding of datePickerMin and datePickerMax.
			Binding binding2 = BindingOperations.GetBinding(datePickerMax, DatePickerIPO.SelectedDateProperty);		// datePickerMin and datePickerMax are part of DatePickerIPO.
			datePickerMin.SetBinding(DatePickerIPO.SelectedDateProperty, binding2);			// Swap bindings of datePickerMin and datePickerMax
			datePickerMax.SetBinding(DatePickerIPO.SelectedDateProperty, binding1);

			// The flag is set only around the swap, so OnDateChange returns early for date changes
			// the rebinding raises.
			SA_ViewModel.disablePeriodSliceChange = false;
		}

		void PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// The main identifier follows the first column when it has one; otherwise the existing
			// identifier is kept and the title is rebuilt from it.
			if (e.PropertyName == "UpdateMainIdentifier")
			{
				if ((0 < SA_ViewModel.LsColumns.Count) && (null != SA_ViewModel.LsColumns[0].identifier))
				{
					SA_ViewModel.Identifier = SA_ViewModel.LsColumns[0].identifier;
				}
				this.Title = "Series Analysis on " + SA_ViewModel.Identifier.name;
			}
		}

		void OnColumnChange(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
		{
			// Deselections carry no added items and are ignored; only the first added item is
			// used.
			if (e.AddedItems.Count <= 0) return;
			var col = e.AddedItems[0] as SAColumn;
			if (col == null || col.identifier == null) return;
			SA_ViewModel.Identifier = col.identifier;
		}

		// Handler for date changes Since to To
		public void OnDateChange(object sender, RoutedEventArgs e)
		{
			// Ignore the behavior
			if (SA_ViewModel.disablePeriodSliceChange) return;

			// The picker's name is reached by walking Parent from the control, to its Grid, to the
			// DatePickerIPO. This branch runs only when no From date is set and the change came
			// from datePickerMax.
			if (!SA_ViewModel.settings.dateMin.HasValue && (((sender as Control).Parent as Grid).Parent as DatePickerIPO).Name == "datePickerMax")
			{
				// Assign BinderDateMin to DateMin when the user change the date in From to after To
				SA_ViewModel.disablePeriodSliceChange = true;
				// The picked date is parsed from the event source's text. To takes the settings'
				// dateStamp and From takes the picked date, with the flag set so the changes these
				// assignments cause are ignored.
				DateTime selectedDate = DateTime.Parse(e.Source.ToString());
				SA_ViewModel.settings.dateMax = SA_ViewModel.settings.dateStamp;
				SA_ViewModel.settings.dateMin = selectedDate;
				SA_ViewModel.disablePeriodSliceChange = false;
			}

			// Any date change that gets past the guard switches the period slice to eFT.
			SA_ViewModel.settings.periodSlice = PeriodSlice.eFT;
		}

		// Handler for Base100 Date changes
		public void OnDateBase100Change(object sender, RoutedEventArgs e)
		{
			// Returns early while the view model suppresses Base100 updates; otherwise the view
			// model recomputes its Base100 values.
			if (SA_ViewModel.disableBase100Change) return;
			SA_ViewModel.UpdateBase100Vars();
		}

		public void OnBase100Min(object sender, RoutedEventArgs routedEventArgs)
		{
			// Sets the Base100 date to the start of the range; OnBase100Max below sets it to the
			// end.
			SA_ViewModel.settings.dateBase100 = SA_ViewModel.settings.dateMin;
		}

		public void OnBase100Max(object sender, RoutedEventArgs routedEventArgs)
		{
			SA_ViewModel.settings.dateBase100 = SA_ViewModel.settings.dateMax;
		}

		private void saColumnsContextMenuOpening(object sender, ContextMenuEventArgs e)
		{
			var lb = sender as ListBox;
			// The menu is cleared on every opening and rebuilt only when double scale is on and
			// the selected column has an identifier.
			lb.ContextMenu = null;

			if (!SA_ViewModel.doubleScaleEnabled)
				return;

			var col = lb.SelectedItem as SAColumn;
			if (col == null || col.identifier == null)
				return;

			ContextMenu contextMenu = new ContextMenu();
			MenuItem menuItem = new MenuItem();
			// A column on eRight offers the move to the left scale; eLeft and eNone offer the move
			// to the right scale.
			menuItem.Header = col.yscale == SAColumn.eYScale.eRight ? "Move to Left Scale" : "Move to Right Scale";
			// The Tag carries the column to MenuItemClick, which passes it to the view model's
			// MoveColumn.
			menuItem.Tag = col;
			menuItem.Click += MenuItemClick;
			contextMenu.Items.Add(menuItem);
			lb.ContextMenu = contextMenu;

		}

		private void MenuItemClick(object sender, RoutedEventArgs e)
		{
			var mi = sender as MenuItem;
			SA_ViewModel.MoveColumn(mi.Tag as SAColumn);
		}
	}

	/// <summary>
	/// One entry of the column list; only identifier and formula are serialized to JSON.
	/// </summary>
	class SAColumn
	{
		public enum eYScale { eNone, eLeft, eRight }

		public Identifier identifier { get; set; }
		public Formula formula { get; set; }

		[JsonIgnoreAttribute]
		public eYScale yscale { get; set; }

		[JsonIgnoreAttribute]
		public string label
		{
			get
			{
				if (identifier == null)
					return "";
				// For name N, formula label F and yscale eLeft, the label reads N, F and (L) on
				// three lines; eNone adds no third line.
				return identifier.name + "\n" + formula.label + (yscale == eYScale.eNone ? "" : "\n" + (yscale == eYScale.eLeft ? "(L)" : "(R)"));
			}
			set { }
		}
		
		[JsonIgnoreAttribute]
		public string defaultLabel => Formula.defaultLabel;

		[JsonIgnoreAttribute]
		public string tooltip
		{
			get
			{
				if (identifier == null)
					return null;
				// No identifier gives a null tooltip; otherwise the scale suffix is spelled out as
				// "(L) - Left Axis" or "(R) - Right Axis".
				return identifier.name + "\n" + formula.tooltip + (yscale == eYScale.eNone ? "" : "\n" + (yscale == eYScale.eLeft ? "(L) - Left Axis" : "(R) - Right Axis"));
			}
		}
		[JsonIgnoreAttribute]
		public bool ShowClearButton => formula == null ? false : formula.ShowClearButton;

		/// <summary>
		/// Label editing is switched off for every column.
		/// </summary>
		[JsonIgnoreAttribute]
		public bool EditLabelEnabled => false;
	}
}
