/*
 * Connects a formula-picking widget, the WidgetController built over five child panels of this
 * control, to a report's list of formula columns reached through IFormulaBarViewModel and two list
 * boxes, one for columns and one for lines. Initialize must run first to build the controller and
 * hook its events, and InitInterface must run before the add, modify, delete, clear and selection
 * handlers can work. Each change in the widget's output rebuilds a FormulaSelectionState, fetches
 * its metadata and places a relative control in the arguments panel. When a formula looks like a
 * function whose arguments are not loaded yet, add, modify and output handling wait until
 * FormulaArgumentsLoaded fires or a timer elapses, whichever comes first. Selecting a column
 * pushes its formula back into the widget and restores its relative identifier and statistics
 * method.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI.Controls;
using BelreVo.TaskPane.Widgets;
using BelreVo.TaskPane.Widgets.Controls;
using Newtonsoft.Json;
using QuickReportUI;

namespace BelreVo.QRLib.UI.Controls
{
    /// <summary>
    /// Interaction logic for FormulaBar.xaml
    /// </summary>
    internal partial class FormulaBar : UserControl, INotifyPropertyChanged
    {

        /// <summary>
        /// Stays null until Initialize runs, so every member that reads it needs Initialize to have
        /// run first.
        /// </summary>
        private BelreVo.TaskPane.Widgets.WidgetController controller = null;
        /// <summary>
        /// Supplied by Initialize; Dispose writes the controller's state back into it.
        /// </summary>
        private WidgetControllerSettings controllersettings = null;

        /// <summary>
        /// Holds the state built from the widget's latest output. SetFormulaSelectionState replaces
        /// it only when a newly built state is not equal to it.
        /// </summary>
        private FormulaSelectionState formulaselectionstate = null;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raised by the Visibility properties below so that XAML bindings pick up their new
        /// values.
        /// </summary>
        private void NotifyPropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        public WidgetController WidgetController()
        {
            return controller;
        }
        /// <summary>
        /// Reads the widget's current output. Callers treat element 0 as the active formula.
        /// </summary>
        public List<Output.Formula> CurrentWidgetFormulas()
        {
            return this.controller.GetOutput().Formulas;
        }

        /// <summary>
        /// A single instance for the life of the control. InsertRelativeControl adds it to the
        /// arguments panel at most once, and a mouse press on the widget's formula list hides it.
        /// </summary>
        private RelativeControlQR relativeControl = new RelativeControlQR();

        public FormulaSelectionState FormulaSelectionState()
        {
            return this.formulaselectionstate;
        }

        public RelativeControlQR RelativeControl()
        {
            return this.relativeControl;
        }
        /// <summary>
        /// Reads TAItem directly, so the relative control must already have an item.
        /// </summary>
        public Identifier CurrentRelativeIdentifier()
        {
            return new Identifier { id = this.relativeControl.TAItem.id, name = this.relativeControl.TAItem.name };
        }

        /// <summary>
        /// Static, so all FormulaBar instances share it. It is the 2500 ms fallback that completes
        /// a waiting add or modify when the widget never reports that arguments were loaded.
        /// </summary>
        private static Timer functionTimerAMF;
        /// <summary>
        /// Static and shared like the other timer; it is the 2000 ms fallback for waiting
        /// output-change handling.
        /// </summary>
        private static Timer functionTimerOOC;

        /// <summary>
        /// The report's global mode. SetMode compares a column's mode against it to decide whether
        /// the formula panel is enabled.
        /// </summary>
        private BelreVo.TaskPane.Widgets.WidgetController.Mode currentReportMode;
        /// <summary>
        /// Passed to FetchMetadata each time the selection state changes.
        /// </summary>
        private RemoteFctParams remotefctparams;
        /// <summary>
        /// Configuration key whose JSON dictionary supplies relative-control arguments when the
        /// formula's own metadata gives none.
        /// </summary>
        private string relativeLookupKey;

        /// <summary>
        /// Raised from the controller's Initialized event, before any pending column is applied.
        /// </summary>
        public event EventHandler<EventArgs> CtrlrInitialized;
        /// <summary>
        /// One-shot callbacks run by FormulaArgumentsLoaded and then cleared. If the timer elapses
        /// first, it clears them instead, so a waiting operation completes only once.
        /// </summary>
        public event EventHandler<EventArgs> functionEventHandlerAMF;
        public event EventHandler<EventArgs> functionEventHandlerOOC;

        public FormulaBar()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Handed to the widget as GetExternalArgsMap, so the widget pulls current report options
        /// on demand. InitInterface must have set the view model before the widget calls it.
        /// </summary>
        private Dictionary<string, string> GetReportOptions()
        {
            Dictionary<string, string> reportOptions = new Dictionary<string, string>();
            iformulabarviewmodel.GetReportOptions(ref reportOptions, this);
            return reportOptions;
        }

        /// <summary>
        /// External arguments come from a JSON string list stored under externalArgsKey. The
        /// defaults are used when there is no configuration or the key is absent. An empty
        /// controllersettingsKey skips the merge-dates override.
        /// </summary>
        public void Initialize(Window window, WidgetControllerSettings controllersettings_, String externalArgsKey, List<String> externalArgsDefault, RemoteFctParams remotefctparams_, String relativeLookupKey_, String controllersettingsKey="")
        {
            List<String> externalArgs;
            if (Repository.Instance.Configuration != null)
            {
                var json = Repository.Instance.GetConfig(externalArgsKey, null);
                if (json != null)
                {
                    externalArgs = JsonConvert.DeserializeObject<List<String>>(json);
                }
                else
                {
                    externalArgs = externalArgsDefault;
                }
            }
            else
            {
                externalArgs = externalArgsDefault;
            }
            this.controllersettings = controllersettings_;
            this.remotefctparams = remotefctparams_;
            if (controllersettingsKey!="")
            {
                var json = Repository.Instance.GetConfig(controllersettingsKey, "{}");
                // The "{}" default makes a missing key yield an empty map, so TryGetValue leaves
                // the value null.
                var dico = JsonConvert.DeserializeObject<Dictionary<string, String>>(json);
                String IsMergeDatesEnabledconfig = "";

                dico.TryGetValue("IsMergeDatesEnabled", out IsMergeDatesEnabledconfig);
                // Only the exact string "FALSE" turns merging off. A null, "false" or any other
                // value gives true. This writes to the settings object the caller passed in.
                controllersettings.IsMergeDatesEnabled = !(IsMergeDatesEnabledconfig == "FALSE");
            }

            this.relativeLookupKey = relativeLookupKey_;

            // Seeds the report mode with the starting mode, so columns of that mode open with the
            // panel enabled.
            this.currentReportMode = this.controllersettings.Mode;
            BelreVo.TaskPane.Widgets.Options options = new BelreVo.TaskPane.Widgets.Options
            {
                StartMode = this.controllersettings.Mode,
                StartBelreVoRecommended = this.controllersettings.Recommended,
                IsRealTimeLibraryAlwaysEnabled = true,
                IsPrefixAndSuffixHiddenInSimpleModes = false,
                IsLocalDateFormatShownForDateArguments = true,
                IsMergeDatesEnabled = this.controllersettings.IsMergeDatesEnabled,
                ExternalArguments = externalArgs,
                FormulaListDisplayStartMode = this.controllersettings.DisplayMode,
                StartFavorites = this.controllersettings.Favorites,
                IsUseCustomFormulaDefinitionEnabled = true,
                IsSavingCustomFqlCodesDisabled = true,
                IsRetainCustomFormulaDefinitionOnSaveEnabled = true,
                CustomFormulaWarningMessage = "This formula is or contains a custom code. Please check that formula arguments are compatible with report options before inserting it in the report",
                PoundArgumentWarningMessage = "This custom foruma's definition contains # argument placeholders. Replace them before using this code.",
                GetExternalArgsMap = GetReportOptions
            };
            // The controller drives the five named child elements declared in this control's XAML.
            this.controller = new WidgetController(
                        window,
                        this.widIdentifier,
                        this.widDataItem,
                        this.widArguments,
                        this.widFormulaWorkspace,
                        this.widFormulaInformation,
                options);

            // A SetCurrentFormula call made before initialization is only recorded. It is applied
            // here once the widget is ready and then cleared.
            this.controller.Initialized += (object o, WidgetController.InitializationEventArgs e) =>
            {
                if (this.CtrlrInitialized != null)
                {
                    this.CtrlrInitialized(this, EventArgs.Empty);
                }
                if (this.pendingColumn != null)
                {
                    this.SetCurrentFormula(this.pendingColumn);
                    this.pendingColumn = null;
                }
            };
            this.controller.OutputChanged += this.OnOutputChange;
            // The widget's own insert request is honoured only while the button group is enabled.
            // It goes through AddFormula, so it may wait for arguments.
            this.controller.InsertRequested += (object o, EventArgs e) =>
            {
                if (this.IsButtonGroupEnabled)
                {
                    this.AddFormula(o, e);
                }
            };
            // Completes any waiting operation now that arguments exist. Output handling runs
            // before add or modify, so the selection state is refreshed first. Each timer is
            // stopped so it cannot repeat the work.
            this.controller.FormulaArgumentsLoaded += (object o, EventArgs e) =>
            {
                if (this.functionEventHandlerOOC != null)
                {
                    // stop the timer
                    functionTimerOOC.Enabled = false;
                    this.functionEventHandlerOOC(o, e);
                    this.functionEventHandlerOOC = null; // one time processing
                }
                if (this.functionEventHandlerAMF != null)
                {
                    // stop the timer
                    functionTimerAMF.Enabled = false;
                    this.functionEventHandlerAMF(o, e);
                    this.functionEventHandlerAMF = null; // one time processing
                }
            };

            // The widget's formula list is found by element name. Pressing the mouse on it hides
            // the relative control until later output handling updates it.
            var listbox = TreeHelper.FindChildren<ListBox>(this.WidgetPanel).Where((lb) => { return lb.Name == "ListDisplayListBox"; }).First();
            if (listbox != null)
            {
                listbox.PreviewMouseDown += (object o, MouseButtonEventArgs e) =>
                {
                    this.relativeControl.Visibility = Visibility.Hidden;
                };
            }

            // Starts with no statistics method selected.
            statscontrol.Selection = eStatsMethod.eNone;
        }
        /// <summary>
        /// The settings are saved from the controller before it is disposed, because Set reads from
        /// the live controller.
        /// </summary>
        public void Dispose()
        {
            controllersettings.Set(this.controller);
            this.controller.Dispose();
        }
        /// <summary>
        /// SetEnabledPanel always sets this and DisabledPanelVisibility to opposite values.
        /// </summary>
        public Visibility FormulaPanelVisibility
        {
            get { return _formulaPanelVisibility; }
            set
            {
                _formulaPanelVisibility = value;
                NotifyPropertyChanged("FormulaPanelVisibility");
            }
        }
        public Visibility DisabledPanelVisibility
        {
            get { return _disabledPanelVisibility; }
            set
            {
                _disabledPanelVisibility = value;
                NotifyPropertyChanged("DisabledPanelVisibility");
            }
        }
        private Visibility _disabledPanelVisibility = Visibility.Collapsed;

        public Visibility StatisticsVisibility
        {
            get { return _statisticsVisibility; }
            set
            {
                _statisticsVisibility = value;
                NotifyPropertyChanged("StatisticsVisibility");
            }
        }
        /// <summary>
        /// Left at the enum default, Visible, which matches the panel being enabled at startup.
        /// </summary>
        private Visibility _formulaPanelVisibility;
        private Visibility _statisticsVisibility = Visibility.Collapsed;
        public Visibility DisabledPanelDfltTextVisibility
        {
            get { return _disabledPanelDfltTextVisibility; }
            set
            {
                _disabledPanelDfltTextVisibility = value;
                NotifyPropertyChanged("DisabledPanelDfltTextVisibility");
            }
        }
        /// <summary>
        /// Defaults to Visible, so the default disabled-panel text is chosen until SetMode changes
        /// it.
        /// </summary>
        private Visibility _disabledPanelDfltTextVisibility;

        public Visibility DisabledPanelDiffTextVisibility
        {
            get { return _disabledPanelDiffTextVisibility; }
            set
            {
                _disabledPanelDiffTextVisibility = value;
                NotifyPropertyChanged("DisabledPanelDiffTextVisibility");
            }
        }
        private Visibility _disabledPanelDiffTextVisibility = Visibility.Collapsed;
        /// <summary>
        /// Defaults to true. The change callback runs only on an actual change, so the initial
        /// Visible/Collapsed field values must already agree with true.
        /// </summary>
        public static readonly DependencyProperty IsPanelEnabledProperty =
            DependencyProperty.Register(
                "IsPanelEnabled",
                typeof(bool),
                typeof(FormulaBar),
                new FrameworkPropertyMetadata(true, IsPanelEnabledPropertyChanged));

        /// <summary>
        /// Within this file, only the widget's InsertRequested path checks this flag. The add and
        /// modify buttons do not.
        /// </summary>
        public static readonly DependencyProperty IsButtonGroupEnabledProperty =
            DependencyProperty.Register(
                "IsButtonGroupEnabled",
                typeof(bool),
                typeof(FormulaBar),
                new FrameworkPropertyMetadata(true));

        /// <summary>
        /// Defaults to false, which matches the Collapsed initial value of StatisticsVisibility.
        /// </summary>
        public static readonly DependencyProperty IsStatisticsEnabledProperty =
            DependencyProperty.Register(
                "IsStatisticsEnabled",
                typeof(bool),
                typeof(FormulaBar),
                new FrameworkPropertyMetadata(false, IsStatisticsEnabledPropertyChanged));

        public bool IsPanelEnabled
        {
            get
            {
                return (bool)this.GetValue(IsPanelEnabledProperty);
            }
            set
            {
                this.SetValue(IsPanelEnabledProperty, value);
            }
        }

        public bool IsButtonGroupEnabled
        {
            get
            {
                return (bool)this.GetValue(IsButtonGroupEnabledProperty);
            }
            set
            {
                this.SetValue(IsButtonGroupEnabledProperty, value);
            }
        }

        /// <summary>
        /// Shows either the formula panel or the disabled panel, never both.
        /// </summary>
        private void SetEnabledPanel(bool enabled)
        {
            FormulaPanelVisibility = (enabled) ? Visibility.Visible : Visibility.Collapsed;
            DisabledPanelVisibility = (enabled) ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>
        /// Registered only for FormulaBar, so the cast always finds a FormulaBar.
        /// </summary>
        private static void IsPanelEnabledPropertyChanged(DependencyObject obj,
                DependencyPropertyChangedEventArgs e)
        {
            bool isPanelEnabled = (bool)e.NewValue;
            (obj as FormulaBar).SetEnabledPanel(isPanelEnabled);
        }

        public bool IsStatisticsEnabled
        {
            get
            {
                return (bool)this.GetValue(IsStatisticsEnabledProperty);
            }
            set
            {
                this.SetValue(IsStatisticsEnabledProperty, value);
            }
        }

        private static void IsStatisticsEnabledPropertyChanged(DependencyObject obj,
                DependencyPropertyChangedEventArgs e)
        {
            bool isStatsEnabled = (bool)e.NewValue;
            (obj as FormulaBar).StatisticsVisibility = (isStatsEnabled) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// The report-side contract. Indexes are positions in the active formula list box, and
        /// GetOptLsColumnsCount is the number of formula entries. Every edit here is followed by
        /// RefreshLsColumns.
        /// </summary>
        public interface IFormulaBarViewModel
        {
            bool IsTransposed();
            String GetOptKeyword();
            int GetOptLsColumnsCount();
            void InsertColumn(int index, Formula formula);
            void ModifyColumn(int index, Formula formula);
            /// <summary>
            /// Fills the given dictionary with report options for the widget's external arguments.
            /// The return value is ignored here.
            /// </summary>
            Boolean GetReportOptions(ref Dictionary<string, string> reportOptions, FormulaBar formulabar);
            /// <summary>
            /// Maps a list item to its Formula. A null result tells callers the item is not a
            /// formula entry, and they then do nothing.
            /// </summary>
            Formula GetFormula(object o);
            void RemoveColumnAt(int index);
            void ClearLsColumns();
            void RefreshLsColumns();
        }
        /// <summary>
        /// Null until InitInterface.
        /// </summary>
        IFormulaBarViewModel iformulabarviewmodel = null;

        ListBox listboxColumns = null;
        ListBox listboxLines = null;

        /// <summary>
        /// Each call adds another set of event subscriptions, so calling it more than once makes
        /// every handler run more than once.
        /// </summary>
        public void InitInterface(IFormulaBarViewModel iformulabarviewmodel_, ListBox listboxColumns_, ListBox listboxLines_)
        {
            this.iformulabarviewmodel = iformulabarviewmodel_;
            this.listboxColumns = listboxColumns_;
            this.listboxLines = listboxLines_;

            this.IDM_ADDFORMULA.Click += new RoutedEventHandler(AddFormula);
            this.IDM_MODIFYFORMULA.Click += new RoutedEventHandler(ModifyFormula);
            this.IDM_CLEARALLFORMULA.Click += new RoutedEventHandler(ClearAllFormula);

            // Both list boxes feed the same handlers. GetFormulaListBox decides which one the
            // index-based operations use.
            this.listboxColumns.SelectionChanged += OnColumnChange;
            this.listboxLines.SelectionChanged += OnColumnChange;

            this.listboxColumns.KeyDown += DeleteFormula;
            this.listboxLines.KeyDown += DeleteFormula;

            this.listboxColumns.PreviewMouseLeftButtonUp += listboxPreviewMouseLeftButtonUp;
            this.listboxLines.PreviewMouseLeftButtonUp += listboxPreviewMouseLeftButtonUp;
        }

        /// <summary>
        /// When the report is transposed, formulas are shown as lines instead of columns.
        /// </summary>
        ListBox GetFormulaListBox()
        {
            return (this.iformulabarviewmodel.IsTransposed() ? listboxLines : listboxColumns);
        }
        int GetSelectedFormulaIndex()
        {
            return GetFormulaListBox().SelectedIndex;
        }
        /// <summary>
        /// Selecting also scrolls the item into view, so a newly inserted or modified entry becomes
        /// visible.
        /// </summary>
        void SetSelectedFormulaIndex(int index)
        {
            var list = GetFormulaListBox();
            list.SelectedIndex = index;
            list.ScrollIntoView(list.SelectedItem);
        }

        /// <summary>
        /// Passing statsEnabled false forces eNone whatever the statistics control shows.
        /// </summary>
        Formula NewFromFormula(Output.Formula formula_, Identifier relativeTo_, FormulaSelectionState.Metadata.Formula formulaMetaData, bool statsEnabled = true)
        {
            eStatsMethod statsMethod = statsEnabled ? (eStatsMethod)this.statscontrol.Selection : eStatsMethod.eNone;
            return BelreVo.QRLib.UI.FormulaSelectionState.Metadata.NewFormula(formula_, relativeTo_, formulaMetaData, statsMethod);
        }

        /// <summary>
        /// Insertion index example: with 3 entries, selecting index 1 inserts at 2. Selecting index
        /// 2 gives min(3, 3) = 3, which appends. With no selection, the new entry is appended at
        /// index 3.
        /// </summary>
        void AddFormulaImpl(bool calledFromButton)
        {
            //Si rien n'est selectionne ou si la derniere cellule est selectionee on ajoute une colonne a la fin sinon on insert
            int idxCurSelected = GetSelectedFormulaIndex();
            if (idxCurSelected < 0)//Aucune selection
            {
                idxCurSelected = this.iformulabarviewmodel.GetOptLsColumnsCount();
            }
            else
            {
                idxCurSelected = Math.Min(idxCurSelected + 1, this.iformulabarviewmodel.GetOptLsColumnsCount());
            }


            var ls_formula = CurrentWidgetFormulas();
            if (ls_formula.Count == 0)
            {
                MessageBox.Show("Please select a formula in the sidebar.", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }
            // A first FQL code with no arguments while the output still contains '(' is treated as
            // arguments not loaded yet. The insert then waits for FormulaArgumentsLoaded or the
            // timer. Element 0 of FqlCodes is assumed to exist.
            if (calledFromButton && (ls_formula[0].FqlCodes[0].Arguments.Count == 0 && ls_formula[0].FullOutput.IndexOf('(') != -1))
            {
                // Any pending add or modify timer is stopped, because this one replaces it.
                if (functionTimerAMF != null)
                {
                    functionTimerAMF.Enabled = false;
                }
                functionTimerAMF = null;
                functionTimerAMF = new System.Timers.Timer(2500);
                // Hook up the Elapsed event for the timer. 
                functionTimerAMF.Elapsed += (object o, ElapsedEventArgs e) =>
                {
                    // Elapsed is raised on a thread-pool thread, so the work is marshalled to the
                    // UI thread. Clearing the callback stops a later FormulaArgumentsLoaded from
                    // inserting a second time.
                    this.Dispatcher.Invoke(
                            DispatcherPriority.Normal, new System.Action(
                                delegate ()
                                {
                                    functionTimerAMF.Enabled = false;
                                    this.functionEventHandlerAMF = null;
                                    AddFormulaImpl(false);
                                }
                    ));
                };
                functionTimerAMF.Enabled = true;
                // The retry passes false so it inserts directly instead of waiting again.
                this.functionEventHandlerAMF += (object o, EventArgs e) =>
                {
                    AddFormulaImpl(false);
                };
                return;
            }
            // The index was computed before the wait. A retry recomputes it from the selection at
            // that time.
            this.iformulabarviewmodel.InsertColumn(idxCurSelected, NewFromFormula(ls_formula[0], CurrentRelativeIdentifier(), formulaselectionstate.GetFormulaMetadata(ls_formula[0])));
            this.iformulabarviewmodel.RefreshLsColumns();
            SetSelectedFormulaIndex(idxCurSelected);
        }

        void AddFormula(object sender, EventArgs e)
        {
            AddFormulaImpl(true);
        }

        /// <summary>
        /// Replaces the selected entry in place. It does nothing when nothing is selected or the
        /// selection lies beyond the formula count. It shares the add path's waiting logic and
        /// timer.
        /// </summary>
        void ModifyFormulaImpl(bool calledFromButton)
        {
            int idxCurSelected = GetSelectedFormulaIndex();

            if (idxCurSelected < 0)
            {
                return;
            }

            if (idxCurSelected >= this.iformulabarviewmodel.GetOptLsColumnsCount())
            {
                return;
            }

            var ls_formula = CurrentWidgetFormulas();
            if (ls_formula.Count == 0)
            {
                MessageBox.Show("Please select a formula in the sidebar.", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }
            // Same arguments-not-loaded test as in AddFormulaImpl. Starting a modify stops any add
            // timer still pending, since both use the same timer.
            if (calledFromButton && (ls_formula[0].FqlCodes[0].Arguments.Count == 0 && ls_formula[0].FullOutput.IndexOf('(') != -1))
            {
                if (functionTimerAMF != null)
                {
                    functionTimerAMF.Enabled = false;
                }
                functionTimerAMF = null;
                functionTimerAMF = new System.Timers.Timer(2500);
                // Hook up the Elapsed event for the timer. 
                functionTimerAMF.Elapsed += (object o, ElapsedEventArgs e) =>
                {
                    this.Dispatcher.Invoke(
                            DispatcherPriority.Normal, new System.Action(
                                delegate ()
                                {
                                    functionTimerAMF.Enabled = false;
                                    this.functionEventHandlerAMF = null;
                                    ModifyFormulaImpl(false);
                                }
                    ));
                };
                functionTimerAMF.Enabled = true;
                this.functionEventHandlerAMF += (object o, EventArgs e) =>
                {
                    ModifyFormulaImpl(false);
                };
                return;
            }
            this.iformulabarviewmodel.ModifyColumn(idxCurSelected, NewFromFormula(ls_formula[0], CurrentRelativeIdentifier(), formulaselectionstate.GetFormulaMetadata(ls_formula[0])));
            this.iformulabarviewmodel.RefreshLsColumns();
            SetSelectedFormulaIndex(idxCurSelected);
        }

        void ModifyFormula(object sender, EventArgs e)
        {
            ModifyFormulaImpl(true);
        }

        /// <summary>
        /// Only the Delete key acts, and only on items the view model recognises as formulas. The
        /// same index is then requested for reselection.
        /// </summary>
        void DeleteFormula(object source, KeyEventArgs e)
        {
            if (e.Key != Key.Delete) { return; }

            var selitem = (source as ListBox).SelectedItem;
            if (this.iformulabarviewmodel.GetFormula(selitem) == null)
            {
                return;
            }
            //On recupere l'id de l'element a supprimer
            var itemToRemove = (source as ListBox).SelectedIndex;
            DeleteFormula(itemToRemove, itemToRemove);

        }

        /// <summary>
        /// Indexes at or beyond the formula count are ignored. After removal the selection is
        /// clamped to the new last entry. Example: 3 entries, remove 2 and select 2, which gives
        /// min(2, 1) = 1. Removing the only entry selects -1, which leaves nothing selected.
        /// </summary>
        public void DeleteFormula(int itemToRemove, int itemToSelect)
        {
            if (itemToRemove >= this.iformulabarviewmodel.GetOptLsColumnsCount())
            {
                return;
            }

            this.iformulabarviewmodel.RemoveColumnAt(itemToRemove);
            this.iformulabarviewmodel.RefreshLsColumns();
            SetSelectedFormulaIndex(Math.Min(itemToSelect, this.iformulabarviewmodel.GetOptLsColumnsCount() - 1));
        }

        void ClearAllFormula(object sender, EventArgs e)
        {
            this.iformulabarviewmodel.ClearLsColumns();
            this.iformulabarviewmodel.RefreshLsColumns();
        }

        /// <summary>
        /// Handles the clear button inside a list item template: a Rectangle whose parent Grid is
        /// named buttonClear. The Grid's DataContext is the list item. Deleting it keeps the
        /// current selection index, clamped. Example: selection 0, remove 2 of 3, and 0 stays
        /// selected.
        /// </summary>
        void listboxPreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (e.OriginalSource is System.Windows.Shapes.Rectangle
                 && (e.OriginalSource as System.Windows.Shapes.Rectangle).Parent is Grid
                 && ((e.OriginalSource as System.Windows.Shapes.Rectangle).Parent as Grid).Name == "buttonClear")
            {
                var data = ((e.OriginalSource as System.Windows.Shapes.Rectangle).Parent as Grid).DataContext;
                if (data == null) { return; }
                var list = GetFormulaListBox();
                var itemToRemove = list.Items.IndexOf(data);
                var itemToSelect = list.SelectedIndex;
                DeleteFormula(itemToRemove, itemToSelect);
            }
        }

        /// <summary>
        /// One-shot work queued by OnColumnChange while the widget loads a new formula.
        /// OnOutputChangeImpl invokes it after refreshing the relative control and then clears it.
        /// </summary>
        private event EventHandler<EventArgs> handlerOnColumnChange;

        /// <summary>
        /// Copies the selected column's relative identifier and statistics method into the UI. If
        /// the column has no original label, it takes the one from the widget's current formula and
        /// writes it into the stored column object.
        /// </summary>
        void SetQRSpecificInputs(object o, EventArgs e)
        {
            this.relativeControl.CurrentIdentifier = this.columnOnColumnChange.relativeTo;
            this.relativeControl.UpdateUI();

            this.statscontrol.Selection = this.columnOnColumnChange.statsmethod;

            if (this.columnOnColumnChange.originalLabel == null)
            {
                Formula formula = GetCurrentFormula();

                if (formula != null)
                {
                    this.columnOnColumnChange.originalLabel = formula.originalLabel;
                }
            }
        }

        /// <summary>
        /// The column most recently selected in a list box, read later by SetQRSpecificInputs.
        /// </summary>
        Formula columnOnColumnChange = null;
        /// <summary>
        /// Drops the first two characters of the widget output before comparing it with the stored
        /// formula text. If they differ, the widget is reloaded and the column inputs wait for the
        /// resulting output change. If they match, the inputs are applied at once.
        /// </summary>
        void OnColumnChange(object sender, SelectionChangedEventArgs e)
        {
            if (e.AddedItems.Count > 0)
            {
                var formula = this.iformulabarviewmodel.GetFormula(e.AddedItems[0]);
                if (formula == null) return;

                // A column whose type differs from the report mode disables the formula panel.
                SetMode(formula.type);

                if (formula.formula != null)
                {
                    var currentFormulas = CurrentWidgetFormulas();
                    columnOnColumnChange = formula;
                    if (currentFormulas.Count == 0 || currentFormulas[0].FullOutput.Substring(2) != formula.formula)
                    {
                        handlerOnColumnChange += SetQRSpecificInputs;
                        this.controller.SetFormula(formula.formula);
                    }
                    else
                    {
                        SetQRSpecificInputs(sender, e);
                    }
                }
                else
                {
                    // A column without formula text has no relative target or statistics, so both
                    // are reset.
                    this.relativeControl.CurrentIdentifier = "";
                    this.relativeControl.UpdateUI();
                    this.statscontrol.Selection = eStatsMethod.eNone;
                }
                return;
            }
            else if (e.RemovedItems.Count > 0 && (sender as ListBox).Items.Count == 0)
            {
                // The last entry was removed, so the relative identifier is cleared.
                this.relativeControl.CurrentIdentifier = "";
                this.relativeControl.UpdateUI();
            }
        }

        /// <summary>
        /// With an empty output, the relative settings are cleared and the definition expander
        /// collapses. Unlike add and modify, a running output timer is kept rather than restarted,
        /// so repeated output changes while waiting are ignored.
        /// </summary>
        private void OnOutputChangeImpl(bool calledFromEvent)
        {
            var ls_formula = this.controller.GetOutput().Formulas;
            if (ls_formula.Count == 0)
            {
                this.relativeControl.settings = null;
                this.relativeControl.UpdateUI();
                expanderDefinition.IsExpanded = false;
                return;
            }
            if (calledFromEvent && (ls_formula[0].FqlCodes[0].Arguments.Count == 0 && ls_formula[0].FullOutput.IndexOf('(') != -1))
            {
                if (functionTimerOOC != null && functionTimerOOC.Enabled)
                {
                    return;
                }
                functionTimerOOC = null;
                functionTimerOOC = new System.Timers.Timer(2000);
                // Hook up the Elapsed event for the timer. 
                functionTimerOOC.Elapsed += (object o, ElapsedEventArgs e) =>
                {
                    this.Dispatcher.Invoke(
                            DispatcherPriority.Normal, new System.Action(
                                delegate ()
                                {
                                    functionTimerOOC.Enabled = false;
                                    this.functionEventHandlerOOC = null;
                                    OnOutputChangeImpl(false);
                                }
                    ));
                };
                functionTimerOOC.Enabled = true;
                this.functionEventHandlerOOC += (object o, EventArgs e) =>
                {
                    OnOutputChangeImpl(false);
                };
                return;
            }
            else
            {
                //Initialiser FormulaSelectionState
                if (SetFormulaSelectionState(ls_formula))
                {
                    // Example: a single formula whose metadata carries relative settings uses
                    // those settings and their widget arguments. Several formulas, or none
                    // carrying settings, fall back to the shared metadata with arguments read from
                    // configuration.
                    if (ls_formula.Count == 1 && formulaselectionstate.ls_formulaState[0].formulaMetadata != null && formulaselectionstate.ls_formulaState[0].formulaMetadata.relativeSettings != null)
                    {
                        this.relativeControl.settings = formulaselectionstate.ls_formulaState[0].formulaMetadata.relativeSettings;
                        this.relativeControl.SetArgs(this.relativeControl.settings.idWidgetArgs);
                    }
                    else
                    {
                        this.relativeControl.settings = formulaselectionstate.metadata.relativeSettings;

                        // The "{}" default gives an empty argument map when the key is not
                        // configured.
                        this.relativeControl.SetArgs(JsonConvert.DeserializeObject<Dictionary<string, string>>(Repository.Instance.GetConfig(relativeLookupKey, "{}")));
                    }
                }

                //Insertion du bouton relative
                InsertRelativeControl();


                // Queued column inputs run last, so the identifier they set is not overwritten by
                // the settings applied above.
                if (this.handlerOnColumnChange != null)
                {
                    this.handlerOnColumnChange(this, EventArgs.Empty);
                    this.handlerOnColumnChange = null;
                }
            }
        }

        /// <summary>
        /// The state is keyed by the view model's option keyword. An equal state returns false and
        /// avoids fetching metadata again. Otherwise the state is replaced and its metadata
        /// fetched.
        /// </summary>
        private bool SetFormulaSelectionState(List<Output.Formula> ls_formula)
        {
            var newformulaselectionstate = new FormulaSelectionState(iformulabarviewmodel.GetOptKeyword());
            newformulaselectionstate.Initialize(ls_formula);
            if (newformulaselectionstate.IsEqual(this.formulaselectionstate))
            {
                return false;
            }
            this.formulaselectionstate = newformulaselectionstate;
            this.formulaselectionstate.FetchMetadata(this.remotefctparams);
            return true;
        }

        private void InsertRelativeControl()
        {
            // After widget initialization, the following are loaded:
            // Formula Info, Formula Workspace, and Formula Arguments.
            // We add the Relative Control to Formula Arguments.

            UserControl baseFormulaArguments = TreeHelper.FindChildren<UserControl>(this.WidgetPanel).Where((uc) => { return uc.Name == "baseFormulaArguments"; }).First();
            if (baseFormulaArguments == null) return;
            var panels = TreeHelper.FindChildren<StackPanel>(baseFormulaArguments).First();
            if (panels == null) return;
            // Runs on every output change, so the control is added only when it is not already in
            // the panel.
            if (TreeHelper.FindChildren<RelativeControlQR>(panels).Count() != 0) return;
            panels.Children.Add(this.relativeControl);
        }

        /// <summary>
        /// Passing true allows the handling to wait when arguments are not loaded.
        /// </summary>
        private void OnOutputChange(object sender, EventArgs e)
        {
            OnOutputChangeImpl(true);
        }

        /// <summary>
        /// Clearing the list selection and returning to the report mode makes SetMode see the same
        /// mode, which re-enables the formula panel.
        /// </summary>
        public void hyperlinkClick(object sender, RoutedEventArgs e)
        {
            GetFormulaListBox().UnselectAll();
            SetMode(currentReportMode);
        }

        /// <summary>
        /// Changes the report mode without touching panel visibility. The next SetMode call
        /// compares against the new mode.
        /// </summary>
        public void SetGlobalMode(BelreVo.TaskPane.Widgets.WidgetController.Mode mode)
        {
            currentReportMode = mode;
            this.controller.SetMode(mode);
        }

        /// <summary>
        /// Example: report mode Fql and a Screening column gives isSameMode false. The disabled
        /// panel then shows the "different" text. With matching modes the formula panel shows and
        /// the default text is selected.
        /// </summary>
        private void SetMode(BelreVo.TaskPane.Widgets.WidgetController.Mode mode)
        {
            this.controller.SetMode(mode);
            bool isSameMode = (currentReportMode == mode);
            SetEnabledPanel(isSameMode);
            DisabledPanelDfltTextVisibility = (isSameMode) ? Visibility.Visible : Visibility.Collapsed;
            DisabledPanelDiffTextVisibility = (isSameMode) ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>
        /// Only eFql and eScreening are mapped. Any other type leaves the widget mode and the
        /// panels unchanged.
        /// </summary>
        private void SetMode(BelreVo.QRLib.Data.Formula.eFormulatype type)
        {
            switch (type)
            {
                case BelreVo.QRLib.Data.Formula.eFormulatype.eFql:
                    SetMode(BelreVo.TaskPane.Widgets.WidgetController.Mode.Fql);
                    break;
                case BelreVo.QRLib.Data.Formula.eFormulatype.eScreening:
                    SetMode(BelreVo.TaskPane.Widgets.WidgetController.Mode.Screening);
                    break;
            }
        }

        /// <summary>
        /// Returns null when the widget has no formula. Otherwise it refreshes the selection state
        /// first so the metadata matches the formula being converted.
        /// </summary>
        public Formula GetCurrentFormula(bool statsEnabled = true)
        {
            var ls_formula = CurrentWidgetFormulas();
            if (ls_formula.Count == 0)
            {
                return null;
            }
            SetFormulaSelectionState(ls_formula);

            return NewFromFormula(ls_formula[0], CurrentRelativeIdentifier(), formulaselectionstate.GetFormulaMetadata(ls_formula[0]), statsEnabled);
        }

        /// <summary>
        /// Only the latest call made before initialization is kept, because each one overwrites it.
        /// </summary>
        Formula pendingColumn = null;

        /// <summary>
        /// Unlike OnColumnChange, the relative identifier and statistics are applied at once, even
        /// when the widget is still loading the new formula. A column without formula text only
        /// changes the mode.
        /// </summary>
        public void SetCurrentFormula(Formula column)
        {
            //Si la webview n'est pas encore initialisee c'est pas la peine de faire quoi que ce soit
            if (!this.controller.IsInitialized)
            {
                pendingColumn = column;
                return;
            }

            SetMode(column.type);

            if (column.formula != null)
            {
                var formulawidgetoutput = this.controller.GetOutput();
                if (formulawidgetoutput.Formulas.Count == 0 || formulawidgetoutput.Formulas[0].FullOutput.Substring(2) != column.formula)
                {
                    this.controller.SetFormula(column.formula);
                }

                this.relativeControl.CurrentIdentifier = column.relativeTo;
                this.relativeControl.UpdateUI();
                this.statscontrol.Selection = column.statsmethod;
            }
        }
    }

}
