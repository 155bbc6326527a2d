/*
 * A WPF window for index breakdown settings, plus the binding helpers its XAML uses: a style
 * selector, an enum-backed combo box, visibility converters, and the grouping and column models
 * shown in its lists. The constructor with arguments makes an IDXB_ViewModel the DataContext and
 * links it to a formula bar and a reference-picker widget. Property-change notifications from the
 * settings and the view model switch the column list's templates. The formula bar's current
 * formula flows into the view model's grouping column, and back again on double-click or after the
 * bar finishes initializing. Closing releases the view model and disposes the formula bar.
 */
using BelreVo.QRLib;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI;
using BelreVo.QRLib.UI.Controls;
using BelreVo.TaskPane.Widgets;
using log4net;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;
using System.ComponentModel;

namespace QuickReportUI
{
    /// <summary>
    /// Interaction logic for IDXB_dialog.xaml
    /// </summary>
    /// 
    internal partial class IDXB_dialog : Window
    {
        public IDXB_dialog()
        {
            InitializeComponent();
            // With a null breakdown, Initialize returns before any wiring, so this constructor
            // leaves the formula bar, the reference widget and all event handlers unconnected.
            Initialize(null, null, null);
        }

        public IDXB_dialog(OptIndexBreakdown optIndexBreakdown_, InvokeMode invokeMode, WidgetControllerSettings controllersettings)
        {
            InitializeComponent();
            Initialize(optIndexBreakdown_, invokeMode, controllersettings);
        }

        /// <summary>
        /// Initialize to deal with extra arguments
        /// </summary>
        /// <param name="optIndexBreakdown_"></param>
        /// <param name="invokeMode"></param>
        /// <param name="controllersettings_"></param>
        void Initialize(OptIndexBreakdown optIndexBreakdown_, InvokeMode invokeMode, WidgetControllerSettings controllersettings_)
        {
            // The mode is written into the controller settings before formulaBar.Initialize
            // receives them, so the bar starts in the mode converted from the saved fqlMode.
            if (optIndexBreakdown_ != null && optIndexBreakdown_.settings != null)
                controllersettings_.Mode = FQLModeTools.FQLModeToWidgetMode(optIndexBreakdown_.settings.fqlMode);
            if (optIndexBreakdown_ == null)
                return;
            RemoteFctParams remfctparam = new RemoteFctParams(optIndexBreakdown_.usefuelservice);
            // The bar gets this window, the controller settings with the mode set above, the
            // remote-function parameters built from the breakdown's usefuelservice flag, and the
            // configuration keys it reads.
            formulaBar.Initialize(this,
                               controllersettings_,
                               "IDXB_externalArguments",
                               new List<string>(new string[] { "currency" }),
                               remfctparam,
                               "IDXB_referencelookup",
                               "");

            dldToCtrl.Init(optIndexBreakdown_);
            // The reference widget's arguments come from the "IDXB_idlookup" configuration value,
            // read as a JSON object mapping strings to strings.
            reference.SetArgs(Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, string>>(Repository.Instance.GetConfig("IDXB_idlookup", "{}")));
            reference.buttonClear.ToolTip = "Remove Reference";
            reference.SetHintText("Type here to add or change reference                                         ");
            IDXB_ViewModel IDXB_VM = new IDXB_ViewModel(optIndexBreakdown_, invokeMode);
            // Loading the view model waits for the window's Loaded event, and the title is set
            // only after that load, because it reads the equity name from the loaded settings.
            Loaded += delegate { IDXB_VM.Load(optIndexBreakdown_); SetTitle(IDXB_VM); };

            formulaBar.InitInterface(IDXB_VM, idxbColumns, idxbLines);
            // When the formula bar reports it is initialized, OnLoadSettings is raised so that any
            // handler added by PropertyChanged (SetCustomFormula) runs only once the bar can
            // accept a formula.
            formulaBar.CtrlrInitialized += delegate { if (OnLoadSettings != null) OnLoadSettings(null, new EventArgs()); };
            DataContext = IDXB_VM;
            // The settings object and the view model share one handler, which tells the cases
            // apart only by property name.
            optIndexBreakdown_.settings.PropertyChanged += PropertyChanged;
            IDXB_VM.PropertyChanged += PropertyChanged;
            Closing += WindowClosing;

            // AddItem stores a new Identifier copied from the chosen item as the reference;
            // ClearAll removes the reference; other operations are ignored.
            reference.IDWEventRaised += delegate(object o, IdWidgetQR.IDWEventArgs e)
            {
                switch (e.Op)
                {
                    case IdWidgetQR.IDWEventArgs.Operation.AddItem:
                        IDXB_VM.settings.reference = new Identifier { id = e.TAItem.id, name = e.TAItem.name };
                        break;
                    case IdWidgetQR.IDWEventArgs.Operation.ClearAll:
                        IDXB_VM.settings.reference = null;
                        break;
                }
            };

            // ensure that the text grouping textbox can shrink slightly when resizing wider
            textboxCustom.IsVisibleChanged += (o, e) =>
            {
                // Tag marks that the limit is already set, so MaxWidth is fixed only once, at the
                // first visibility change after layout has given the box a nonzero width.
                if (textboxCustom.Tag == null && textboxCustom.ActualWidth != 0)
                {
                    textboxCustom.MaxWidth = textboxCustom.ActualWidth;
                    textboxCustom.Tag = "MaxWidthSet";
                }
            };

            // ensure that user can double-click to edit custom formula
            textboxCustom.MouseDoubleClick += SetCustomFormula;
        }

        /// <summary>
        /// Releases the view model before disposing the formula bar. The view model is reached
        /// through DataContext, so this depends on the full constructor having set it.
        /// </summary>
        void WindowClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            IDXB_ViewModel.OnUniniDlg();
            formulaBar.Dispose();
        }

        /// <summary>
        /// Returns null whenever DataContext is not an IDXB_ViewModel.
        /// </summary>
        internal IDXB_ViewModel IDXB_ViewModel
        {
            get { return DataContext as IDXB_ViewModel; }
        }

        private void SetTitle(IDXB_ViewModel idxbvm)
        {
            Title = "Index Breakdown for " + idxbvm.settings.equity.name;
        }

        /// <summary>
        /// Does nothing if no reference is set. Otherwise the equity is first copied into a new
        /// Identifier, so it survives being overwritten. Example: equity A with reference B becomes
        /// equity B with reference A, and the title is refreshed to name B.
        /// </summary>
        private void SwapEqRef(object sender, RoutedEventArgs e)
        {
            IDXB_ViewModel IDXB = DataContext as IDXB_ViewModel;
            if (IDXB.settings.reference == null) return;
            Identifier temp = new Identifier { id = IDXB.settings.equity.id, name = IDXB.settings.equity.name };
            IDXB.settings.equity = IDXB.settings.reference;
            IDXB.settings.reference = temp;
            SetTitle(IDXB);
        }

        /// <summary>
        /// The formula is assigned to the grouping column before GroupingColumn is cleared; doing
        /// it in the other order would write to a null column. With no current formula, the
        /// grouping label flashes red and bold instead.
        /// </summary>
        public void GetCustomFormula(object sender, RoutedEventArgs routedEventArgs)
        {
            Formula formula = formulaBar.GetCurrentFormula(false);
            if (formula != null)
            {
                IDXB_ViewModel.GroupingColumn.Formula = formula;
                IDXB_ViewModel.GroupingColumn = null;
            }
            else
            {
                Brush brushGroupingSaved = tbCustomGrouping.Foreground;
                FontWeight fontweightGroupingSaved = tbCustomGrouping.FontWeight;

                tbCustomGrouping.Foreground = Brushes.Red;
                tbCustomGrouping.FontWeight = FontWeights.Bold;

                // System.Timers.Timer fires on a thread-pool thread, so the restore is marshalled
                // through the Dispatcher. The timer disables itself in its first callback, so the
                // saved brush and weight are restored once, 2000 ms later.
                System.Timers.Timer restoreColorTimer = new System.Timers.Timer(2000);
                restoreColorTimer.Elapsed += delegate { this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, new System.Action(() => { tbCustomGrouping.Foreground = brushGroupingSaved; tbCustomGrouping.FontWeight = fontweightGroupingSaved; restoreColorTimer.Enabled = false; })); };
                restoreColorTimer.Enabled = true;
            }
        }

        /// <summary>
        /// The EventHandler-compatible signature lets this serve as both the double-click handler
        /// and an OnLoadSettings subscriber. It copies the grouping column's formula into the
        /// formula bar, and does nothing while that formula is null.
        /// </summary>
        public void SetCustomFormula(object sender, EventArgs e)
        {
            if (IDXB_ViewModel.GroupingColumn.Formula != null) //default when no clicks is null
            {
                formulaBar.SetCurrentFormula(IDXB_ViewModel.GroupingColumn.Formula);
                return;
            }
        }

        /// <summary>
        /// Raised with a null sender by the formula bar's CtrlrInitialized handler set up in
        /// Initialize.
        /// </summary>
        public event EventHandler<EventArgs> OnLoadSettings;
        /// <summary>
        /// On "excelOutput", Report mode picks each column's container style through a selector,
        /// while other modes use one chart template and one fixed style. Each branch clears what
        /// the other sets, because in WPF a non-null ItemContainerStyle takes precedence over
        /// ItemContainerStyleSelector.
        /// </summary>
        private void PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "excelOutput")
            {
                if (IDXB_ViewModel.settings.excelOutput == ExcelOutput.Report)
                {
                    idxbColumns.ItemTemplate = null;
                    idxbColumns.ItemContainerStyle = null;
                    idxbColumns.ItemContainerStyleSelector = (StyleSelector)FindResource("coluStyleSelector");
                    lbiGrouping.ContentTemplate = (DataTemplate)FindResource("columnTemplateGrouping");
                    lbiGrouping.Style = null;
                }
                else
                {
                    idxbColumns.ItemTemplate = (DataTemplate)FindResource("columnTemplateChart");
                    idxbColumns.ItemContainerStyleSelector = null;
                    idxbColumns.ItemContainerStyle = (Style)FindResource("coluStyle");
                    lbiGrouping.ContentTemplate = (DataTemplate)FindResource("columnTemplateChart");
                    lbiGrouping.Style = (Style)FindResource("coluStyle");
                }
            }
            // With a custom grouping, SetCustomFormula is subscribed here so that the saved custom
            // formula is pushed into the formula bar once the bar signals it is initialized.
            if (e.PropertyName == "OnLoadSettings" && (DataContext as IDXB_ViewModel).Grouping.CodeOr == eCodeOr.eCustom)
                OnLoadSettings += new EventHandler<EventArgs>(SetCustomFormula);
        }

        /// <summary>
        /// Keeps the newly selected subgrouping visible in a scrolled list.
        /// </summary>
        private void OnSubgroupingChanged(object sender, SelectionChangedEventArgs e)
        {
            (sender as ListBox).ScrollIntoView((sender as ListBox).SelectedItem);
        }
    }

    /// <summary>
    /// Columns carrying an Identifier (equity columns) get ColumnStyleEquity and all others get
    /// ColumnStyleFormula. The item is expected to be an IDXBColumn.
    /// </summary>
    class idxbColumnStyleSelector : StyleSelector
    {
        public Style ColumnStyleEquity { get; set; }
        public Style ColumnStyleFormula { get; set; }

        public override Style SelectStyle(object item, DependencyObject container)
        {
            if ((item as IDXBColumn).Identifier != null) return ColumnStyleEquity;
            return ColumnStyleFormula;
        }
    }

    /// <summary>
    /// A ComboBox filled with every value of the enum named by EnumType, kept in two-way sync with
    /// the Selection dependency property. EnumType is resolved with Type.GetType during
    /// OnInitialized, so it must already be set by then and must name a type that Type.GetType can
    /// find.
    /// </summary>
    class EnumComboBox : ComboBox
    {
        #region public properties

        public string EnumType { get; set; }

        public object Selection
        {
            get { return GetValue(SelectionProperty); }
            set { SetValue(SelectionProperty, value); }
        }

        public static readonly DependencyProperty SelectionProperty = DependencyProperty.Register(
            name: "Selection",
            propertyType: typeof(object),
            ownerType: typeof(EnumComboBox),
            typeMetadata: new FrameworkPropertyMetadata(defaultValue: null,
                propertyChangedCallback: SelectionPropertyChanged));

        /// <summary>
        /// Setting Selection from outside (for example a binding) moves the combo box's
        /// SelectedItem to the matching item.
        /// </summary>
        private static void SelectionPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            (obj as EnumComboBox).SetSelectedItem(e.NewValue);
        }

        #endregion

        #region eventhandler

        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);
            FillItems();
        }

        /// <summary>
        /// A user pick writes the raw enum value, not the EnumItem wrapper, back into Selection.
        /// </summary>
        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            if (e.AddedItems.Count > 0)
                Selection = (e.AddedItems[0] as EnumItem).Enum;
        }

        #endregion

        #region private methods

        void FillItems()
        {
            Type myenumType = Type.GetType(EnumType);
            // One EnumItem is added per enum name, holding the parsed value together with its type
            // for display.
            foreach (String s in Enum.GetNames(myenumType))
            {
                object o = Enum.Parse(myenumType, s);
                lsEnumItem.Add(new EnumItem { Enum = o, EnumType = myenumType });
            }

            ItemsSource = LsEnumItem;
            // Selection may have been set before any items existed, when SetSelectedItem returned
            // early on the empty list, so it is applied again now that the items are filled.
            SetSelectedItem(Selection);
        }

        /// <summary>
        /// Matching compares ToString results, so either a string name or an enum value can select
        /// an item. Example: Selection "Report" or ExcelOutput.Report both match the item whose
        /// value prints "Report". A value that matches nothing falls back to the first item.
        /// </summary>
        void SetSelectedItem(object o)// hard wire to strings
        {
            if (o == null || lsEnumItem.Count == 0) return;
            String label = o.ToString();
            foreach (EnumItem item in lsEnumItem)
            {
                if (label == item.Enum.ToString())
                {
                    SelectedItem = item;
                    return;
                }
            }
            SelectedItem = lsEnumItem[0];
        }

        #endregion

        #region non-public members

        public ObservableCollection<EnumItem> LsEnumItem
        {
            get { return lsEnumItem; }
        }

        /// <summary>
        /// Wraps one enum value; its display text comes from EnumDescriptionConverter.Convert,
        /// called with the value and its enum type.
        /// </summary>
        public class EnumItem
        {
            public object Enum { get; set; }
            public Type EnumType { get; set; }

            public override string ToString()
            {
                return EnumDescriptionConverter.Convert(Enum, EnumType) as string;
            }
        }

        ObservableCollection<EnumItem> lsEnumItem = new ObservableCollection<EnumItem>();

        #endregion
    }

    /// <summary>
    /// Throws when value is not a bool. Inverse flips the input before mapping, and false maps to
    /// Collapsed or Hidden depending on Collapsed. Example: Inverse with true gives Hidden unless
    /// Collapsed is set. ConvertBack returns the converter parameter as bool?, not the incoming
    /// value.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(Visibility))]
    class BooleanToVisibilityConverter : System.Windows.Data.IValueConverter
    {
        public bool Inverse { get; set; }
        public bool Collapsed { get; set; }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool v = (bool)value;
            if (Inverse) v = !v;
            return v ? Visibility.Visible : (Collapsed ? Visibility.Collapsed : Visibility.Hidden);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return parameter as Nullable<bool>;
        }
    }


    /// <summary>
    /// Listing IValueConverter again makes WPF, which calls through the interface, use the new
    /// methods below instead of the base ones. Visible means the bound ExcelOutput equals the
    /// parameter; Inverse and Collapsed still apply through base.Convert.
    /// </summary>
    [ValueConversion(typeof(ExcelOutput), typeof(Visibility))]
    class ExcelOutputToVisibilityConverter : BooleanToVisibilityConverter, System.Windows.Data.IValueConverter
    {
        public new object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            ExcelOutput? eo = value as ExcelOutput?;
            ExcelOutput? eop = parameter as ExcelOutput?;
            bool b = eo == eop;
            return base.Convert(b, targetType, parameter, culture);
        }

        public new object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return parameter as ExcelOutput?;
        }
    }


    /// <summary>
    /// Describes one grouping choice for the breakdown. Only SubGrouping raises change
    /// notifications, and it also raises "label", because a sector grouping's label is its
    /// subgrouping's name.
    /// </summary>
    class Grouping : INotifyPropertyChanged
    {
        public eCodeOr CodeOr { get; set; }
        public int CodeOrInt { get; set; }
        public string Name { get; set; }
        public IDXBColumn Column { get; set; }

        Grouping _subGrouping = null;
        public Grouping SubGrouping
        {
            get { return _subGrouping; }
            set
            {
                _subGrouping = value;
                NotifyPropertyChanged("label");
                NotifyPropertyChanged("SubGrouping");
            }
        }

        /// <summary>
        /// Only market-cap and custom groupings report a rank.
        /// </summary>
        public bool HasRank()
        {
            return CodeOr == eCodeOr.eMktCap || CodeOr == eCodeOr.eCustom;
        }

        public override string ToString()
        {
            return Name;
        }

        public string label
        {
            get { return labelImpl(false); }
        }

        public string ribbonlabel
        {
            get { return labelImpl(true); }
        }

        /// <summary>
        /// The setter does nothing, so the value always comes from the getter. For a custom
        /// grouping without a usable formula it shows "...", while label shows "Custom".
        /// </summary>
        public string customlabel
        {
            get
            {
                if (CodeOr != eCodeOr.eCustom) return "";
                if (!IsValidFormula()) return "...";
                return Column.label;
            }
            set
            { }
        }

        public double width
        {
            get
            {
                return 150;
            }
        }

        public string tooltip
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// The ribbon flag changes only the company case, which reads "Company" on the ribbon and
        /// "Equities" elsewhere. A sector grouping without a subgrouping gives an empty label.
        /// </summary>
        private string labelImpl(bool isribbon)
        {
            switch (CodeOr)
            {
                case eCodeOr.eCompany:
                    return isribbon ? "Company" : "Equities";
                case eCodeOr.eSector:
                    return (SubGrouping == null) ? "" : SubGrouping.Name;
                case eCodeOr.eCustom:
                    return IsValidFormula() ? Column.label : "Custom"; // if no formula defined, label should say "Custom", do not show "..."
                default:
                    return Name;
            }
        }

        /// <summary>
        /// False when the column, its Formula or the formula text is missing, or when that text is
        /// empty.
        /// </summary>
        private bool IsValidFormula()
        {
            if (this.Column == null || this.Column.Formula == null) return false;
            string formula = this.Column.Formula.formula;
            formula = formula ?? "";

            return formula != "";
        }

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
    }


    /// <summary>
    /// The parameter may be an eCodeOr array, a comma-separated string of eCodeOr names parsed with
    /// Enum.Parse, or a single eCodeOr to compare directly. Example: the parameter
    /// "eSector,eCustom" with value eCustom gives Visible, or Hidden with Inverse. Hidden, never
    /// Collapsed, is used for no match, so layout space is kept.
    /// </summary>
    [ValueConversion(typeof(eCodeOr), typeof(Visibility))]
    class CodeOrToVisibilityConverter : System.Windows.Data.IValueConverter
    {
        public bool Inverse { get; set; }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            eCodeOr? codeor = value as eCodeOr?;
            bool b = false;
            if (parameter is Array) //code present in array
            {
                foreach (eCodeOr e in parameter as eCodeOr[])
                {
                    if (codeor == e)
                    {
                        b = true;
                        break;
                    }
                }
            }
            else if (parameter is String) //code present in csv
            {
                foreach (string s in (parameter as string).Split(','))
                {
                    var codeoradded = (eCodeOr)Enum.Parse(typeof(eCodeOr), s);
                    if (codeor == codeoradded)
                    {
                        b = true; break;
                    }
                }
            }
            else //direct comparison of codes!
            {
                eCodeOr? codeor2 = parameter as eCodeOr?;
                b = codeor == codeor2;
            }
            if (Inverse) b = !b;
            return b ? Visibility.Visible : Visibility.Hidden;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return parameter as eCodeOr?;
        }
    }

    /// <summary>
    /// Describes one column in the breakdown list. Its label, width and visibility are chosen by
    /// priority: an Identifier first, then Rank, then Separator or Grouping, then the formula.
    /// </summary>
    class IDXBColumn
    {
        public Identifier Identifier { get; set; }
        public Formula Formula { get; set; }
        public bool Rank { get; set; }
        public bool Separator { get; set; }
        public bool Grouping { get; set; }
        public bool HasGrouping { get; set; }

        public string label
        {
            get
            {
                if (Identifier != null) return Identifier.name;
                else if (Rank) return "Rank";
                else if (Formula != null) return formulalabel;
                return "";
            }
        }

        /// <summary>
        /// With a statistics method chosen, every occurrence of the full statistics label is
        /// replaced. Under a grouping it is replaced by the variant returned for true, and
        /// otherwise it is removed entirely. The StringBuilder capacity of 260 is only a starting
        /// size and grows as needed.
        /// </summary>
        string formulalabel
        {
            get
            {
                /*
                 * Need to strip off "Member Mean" string from formula label 
                 * when specific statistics method chosen.
                 */
                if (Formula != null)
                {
                    if (Formula.statsmethod != eStatsMethod.eNone)
                    {
                        // We need to build a label with a "...Member Mean" and one without
                        var stat = FormulaSelectionState.Metadata.StatisticsLabel(Formula.statsmethod, false);
                        var statwithoutmemberlabel = HasGrouping ? FormulaSelectionState.Metadata.StatisticsLabel(Formula.statsmethod, true) : "";
                        StringBuilder newlabel = new StringBuilder(Formula.label, 260);
                        newlabel.Replace(stat, statwithoutmemberlabel);
                        return newlabel.ToString();
                    }
                    return Formula.label;
                }
                return "";
            }
        }

        public string tooltip
        {
            get { return formulalabel;}
        }

        /// <summary>
        /// Example: an equity column is 240 wide and a rank column 40, even if it also has a
        /// formula.
        /// </summary>
        public double width
        {
            get
            {
                if (Identifier != null) return 240;
                else if (Rank) return 40;
                else if (Separator) return 10;
                else if (Grouping) return 150;
                else return 100;
            }
        }

        /// <summary>
        /// Grouped columns get the wider 120 sub-column width; their main visibility is Collapsed,
        /// as set below.
        /// </summary>
        public double subwidth
        {
            get { return HasGrouping ? 120 : 60; }
        }

        public Visibility visibility
        {
            get { return HasGrouping? Visibility.Collapsed : Visibility.Visible; }
        }

        /// <summary>
        /// False whenever the column has no formula.
        /// </summary>
        public bool ShowClearButton
        {
            get {return this.Formula != null && this.Formula.ShowClearButton; }
        }
    }
}
