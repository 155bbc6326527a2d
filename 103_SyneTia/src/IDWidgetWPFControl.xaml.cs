/*
 * Implements an identifier-entry control made of a typeahead edit box, a drop-down list of added
 * identifiers grouped by category, a tools menu and, for relative or comparison widgets, a
 * benchmark menu. Text, lookup-dialog results, benchmark selections and host calls mostly reach
 * AddIdentsImpl, which resolves them through the native widget API (inline, or on a worker thread
 * when RESOLVE_ASYNC is TRUE) and hands them to AddIdentsInsert; typeahead picks that already
 * carry resolved info go to AddIdentsInsert directly. AddIdentsInsert fills the ItemOrganizer that
 * serves as DataContext, and the IdentifierChanged event is raised through
 * FireIdentifierChangedWrapper. Host settings live as string pairs in m_argMap, and SetArgs
 * applies them once. Text, typeahead parameters and focus requested before the edit box has loaded
 * are saved and replayed in WidgetLoaded. m_bFireEventEnabled is the shared switch that batch
 * updates turn off so that only one final notification is raised.
 */
#region using directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows;
using BelreVo.Interop.LorraNexAPI;
using System.Threading.Tasks;
using System.Linq;
using Newtonsoft.Json;
using BelreVo.Interop.BelreVo_API;
using BelreVo.Interop.OnlineComponentsAPI;
using BelreVo.Platform.Presentation;
using BelreVo.Platform.Dialogs;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using BelreVo.Platform.Presentation.Typeahead;
using SyneTia.ApiStructs;
using BelreVo.Utilities.Atlas;

#endregion

namespace SyneTia
{
    /// <summary>
    /// Interaction logic for IDWidgetWPFControl.xaml
    /// </summary>
    public partial class IDWidgetWPFControl : UserControl
    {
        /// <summary>
        /// Chooses how the widget API object is obtained. A 64-bit process calls an exported native
        /// function, and any other process creates the COM class directly. Because the static
        /// constructor runs before the first GetApi call, the component load always comes before
        /// GetApiObject is called.
        /// </summary>
        private static class ApiLoader
        {
            /// <summary>
            /// Component id passed to ComponentLoaderClass.LoadComponent in the static constructor;
            /// it is used only in 64-bit processes.
            /// </summary>
            private const string LorraNexApiX64ComponentId = "{58B59F8B-5780-49CF-B34A-79A2E08DEF17}";

            /// <summary>
            /// P/Invoke into the native module; the out parameter is marshalled as a COM interface
            /// pointer and the uint status is not examined by GetApi.
            /// </summary>
            [DllImport("LorraNexAPI_X64.fvm", EntryPoint = "GetILorraNexAPIComObject", CallingConvention = CallingConvention.StdCall)]
            static extern uint GetApiObject([MarshalAs(UnmanagedType.Interface)] out ILorraNexAPI obj);

            /// <summary>
            /// Runs once per process, before GetApi is first used, so that the native export can be
            /// called afterwards; the out handle from LoadComponent is discarded.
            /// </summary>
            static ApiLoader()
            {
                if (Environment.Is64BitProcess)
                {
                    new ComponentLoaderClass().LoadComponent(LorraNexApiX64ComponentId, out nint _componentLoader);
                }
            }

            /// <summary>
            /// Each call returns a new API object, and InitializeWidget calls this every time it
            /// runs, so a later SetArgs gives the control a new m_widgetApi and a new Utils bound
            /// to it.
            /// </summary>
            public static ILorraNexAPI GetApi()
            {
                if (Environment.Is64BitProcess)
                {
                    ILorraNexAPI obj = null;
                    GetApiObject(out obj);

                    return obj;
                }
                else
                {
                    return new LorraNexAPIClass();
                }
            }
        }

        /// <summary>
        /// Set by TakeFocusWhenEnabled when focus could not be taken because the control was
        /// disabled; IDWidgetWPFControl_IsEnabledChanged clears it and retries focus once.
        /// </summary>
        private bool _deferFocusTillEnabled = false;
        /// <summary>
        /// Visibility counterpart of _deferFocusTillEnabled, set by TakeFocusWhenVisible and
        /// consumed by IDWidgetWPFControl_IsVisibleChanged.
        /// </summary>
        private bool _deferFocusTillVisible = false;
        /// <summary>
        /// Bound as DataContext. It holds the added items grouped by category, which item is
        /// checked (the current selection), and the collections behind the tools and benchmark
        /// menus.
        /// </summary>
        private ItemOrganizer m_itemOrganizer;
        private bool m_bEnableCategories = true;
        /// <summary>
        /// Replaced on every LaunchIdentifierLookup and exposed through LookupDialog; null until
        /// the first lookup starts.
        /// </summary>
        private IdentifierLookupDlg m_identLookupDialog;
        /// <summary>
        /// While false, FireIdentifierChangedWrapper returns at once. AddIdentsInsert and
        /// IdentifierLookupCompleted turn it off around bulk changes so that checking items raises
        /// no intermediate IdentifierChanged events.
        /// </summary>
        private bool m_bFireEventEnabled = true;
        /// <summary>
        /// Unpacked from the API in the constructor and again in SetArgs. m_maxIds caps the list
        /// size, and any negative value disables the cap; m_taUrlParam supplies the typeahead
        /// parameters.
        /// </summary>
        private ClientParams m_clientParams;
        /// <summary>
        /// Every setting is stored as text, and TRUE/FALSE flags are compared with exact,
        /// case-sensitive string equality.
        /// </summary>
        private Dictionary<string, string> m_argMap;
        private Utils m_utils;
        private SortType m_sortType;
        private string m_defaultWidgetText;
        /// <summary>
        /// Lookup version string such as IL3 or IL4. It decides whether the lookup dialog runs on
        /// the UI thread with an owner window, and whether GetBelreVoAPI(true) returns null.
        /// </summary>
        private string m_AppModelILTypeFlag;
        private ILorraNexAPI m_widgetApi;
        /// <summary>
        /// Results of the last completed lookup dialog with the leading entry removed; returned as
        /// the same list instance by GetIDLookupIdents.
        /// </summary>
        private List<string> m_listLastIDLookupResults;
        private List<string> m_listLastUBResults;
        private bool m_bComparisonWidget;
        private bool m_bRelativeWidget;
        private bool m_bNotificationsEnabled;
        /// <summary>
        /// When true, IdentifierChanged carries every identifier in the list instead of a single
        /// one; set from RETURN_ALL_IDENTS, the Use Multiple IDs menu item or a command.
        /// </summary>
        private bool m_bReturnAllIdents;
        private bool m_hasALL_SELECTED_PORTS;
        private bool m_hasALL_COMPANIES;
        /// <summary>
        /// Reset to false by InitializeWidget. While true, AddIdentsImpl refuses to add and OnOk
        /// reports the typed text unresolved.
        /// </summary>
        private bool m_bNoLookupMode;
        /// <summary>
        /// Makes SetArgs one-shot: the first call sets it and every later call returns immediately.
        /// </summary>
        private bool m_calledSetArgs;
        private bool m_bBasicMode;
        /// <summary>
        /// Script-builder mode: SetEditBoxText accepts only empty text, and SelectionChanged raises
        /// no IdentifierChanged event.
        /// </summary>
        private bool m_bNoSelectMode;
        /// <summary>
        /// When true, SortByIdentHandling raises IdentifierChanged with all identifiers after
        /// sorting.
        /// </summary>
        private bool m_bFireSortMode;
        /// <summary>
        /// Tracks whether the ALL_SELECTED_PORTFOLIOS pseudo-entry is currently in the list, so
        /// that it is inserted or removed only once as portfolios come and go.
        /// </summary>
        private bool ALL_SELECTED_PORTS_SHOWN = false;
        /// <summary>
        /// Text requested while the edit box was not loaded; WidgetLoaded applies it when it is
        /// non-empty and then empties it.
        /// </summary>
        private string m_savedEditBoxText = "";
        /// <summary>
        /// Typeahead app_id parameter held until load when SetArgs runs before the control is
        /// loaded.
        /// </summary>
        private string m_savedTypeaheadParams = "";
        private string m_savedTypeaheadAdditionalParams = "";
        /// <summary>
        /// Task of the most recent lookup dialog; LaunchIdentifierLookup does nothing while its
        /// status is Running.
        /// </summary>
        private Task m_ilTask;

        /// <summary>
        /// Host-supplied callback that returns true and an owner window handle when one is
        /// available; the IL4 lookup path uses it for OWNER_HWND.
        /// </summary>
        public delegate bool GetHwnd(out nint hwnd);

        private System.Windows.Controls.MenuItem m_noSortingMenuItem;
        private System.Windows.Controls.MenuItem m_multipleIdsMenuItem;
        private string m_CmbToolTip = null;
        private BenchmarkMenu.BenchmarkLookupMenu m_benchmarkLookupMenu;
        /// <summary>
        /// Set when SetFocus is called before the edit box has loaded; WidgetLoaded then calls
        /// SetFocus again with m_deferHighlightedText.
        /// </summary>
        private bool m_deferredFocus;
        private bool m_deferHighlightedText;
        private GetHwnd m_officeWindowCallback = null;
        /// <summary>
        /// When false, the next FireIdentifierChangedWrapper call leaves the drop-down open, after
        /// which it is reset to true. Row removal and arrow-key navigation set it so the list stays
        /// visible.
        /// </summary>
        private bool m_closeDialog = true;

        #region Constructors
        /// <summary>
        /// The construction order matters. InitializeComponent must create editBox before
        /// InitializeWidget sets its text. The dictionaries and organizer must exist before
        /// InitializeWidget clears m_argMap and hands BenchMarkMenuItems to the benchmark menu.
        /// m_widgetApi and m_utils from InitializeWidget are needed by GetClientParams and
        /// CreateQuickActionMenu.
        /// </summary>
        public IDWidgetWPFControl()
        {
            // Assign loaded event handler for applying deferred settings
            this.Loaded += WidgetLoaded;
            this.IsEnabledChanged += IDWidgetWPFControl_IsEnabledChanged;
            this.IsVisibleChanged += IDWidgetWPFControl_IsVisibleChanged;

            InitializeComponent();
            m_argMap = new Dictionary<string, string>();
            m_itemOrganizer = new ItemOrganizer(false);
            m_listLastIDLookupResults = new List<string>();
            m_listLastUBResults = new List<string>();

            // true skips the menu reset, because m_noSortingMenuItem is created only later by
            // CreateQuickActionMenu.
            InitializeWidget(true);

            object paramsString;
            // The API returns the client parameters as a packed string, which
            // StructMethods.UnpackClientParams turns into the ClientParams struct; an object that
            // is not a string reaches it as null.
            m_widgetApi.GetClientParams(out paramsString);
            StructMethods.UnpackClientParams(paramsString as string, out m_clientParams);

            CreateQuickActionMenu();

            m_itemOrganizer.Widget = this;
            this.DataContext = m_itemOrganizer;

            // Installs a converter built on the typeahead's item formatter, and routes typeahead
            // picks to OnActiveItemChanged, which adds them to the list.
            editBox.Widget.ItemStringFormatConverter = new FetchSymbolConverter(editBox.Widget.DataSetItemFormatter);
            editBox.Widget.ActiveItemChanged += OnActiveItemChanged;
            dialogButton._closeAfterLosingFocus = false;
        }

        /// <summary>
        /// Restores the default state: a new API object and Utils, an empty box, default hint text,
        /// no sorting, all flags off, and the default args (ILTYPESTRING set to DefaultVersion,
        /// lookups off, RESOLVE_ASYNC FALSE so that resolution runs synchronously). It also builds
        /// a new benchmark menu with its three handlers. The constructor and SetArgs call it.
        /// </summary>
        private void InitializeWidget(bool p_fromConstructor)
        {
            m_widgetApi = ApiLoader.GetApi();
            m_utils = new Utils(m_widgetApi);
            // Before the edit box has loaded this stores an empty string, which WidgetLoaded
            // ignores because it replays only non-empty text.
            SetEditBoxText("");
            SetTooltip("Enter ID");
            m_argMap.Clear();
            m_sortType = SortType.eSORT_NO_SORTING;
            m_bNotificationsEnabled = true;
            m_bReturnAllIdents = m_bRelativeWidget = m_bComparisonWidget = m_hasALL_COMPANIES = m_hasALL_SELECTED_PORTS = false;
            m_defaultWidgetText = "Enter ID";
            m_bNoLookupMode = false;
            m_bNoSelectMode = false;
            m_bFireSortMode = false;
            m_argMap["ILTYPESTRING"] = DefaultVersion;
            m_AppModelILTypeFlag = DefaultVersion;
            m_argMap["ADD_UNIV_LOOKUP"] = "FALSE";
            m_argMap["ADD_EDGAR_LOOKUP"] = "FALSE";

            m_argMap["RESOLVE_ASYNC"] = "FALSE";

            // A new benchmark menu is built on every call and shares the organizer's
            // BenchMarkMenuItems collection, which UpdateBenchMarkMenu(List) later replaces item
            // by item.
            m_benchmarkLookupMenu = new BenchmarkMenu.BenchmarkLookupMenu(m_utils,
                                                                          m_widgetApi,
                                                                          this,
                                                                          m_itemOrganizer.BenchMarkMenuItems);
            m_benchmarkLookupMenu.OnMenuItemSelection += OnMenuItemSelection;
            m_benchmarkLookupMenu.OnMenuItemRecalc += OnMenuItemRecalc;
            m_benchmarkLookupMenu.OnMenuItemRemove += OnMenuItemRemove;

            // Only SetArgs reaches this, after CreateQuickActionMenu has created
            // m_noSortingMenuItem, so the Sort List submenu can be reset to No Sorting here.
            if (!p_fromConstructor)
            {
                m_benchmarkLookupMenu.ResetMenu();
                SortByMenuHandling(m_noSortingMenuItem);
            }
        }

        /// <summary>
        /// IL4 when StandaloneUtilities.ShouldUseIdLookup4 returns true, otherwise IL3; used for
        /// ILTYPESTRING and m_AppModelILTypeFlag until an arg overrides it.
        /// </summary>
        private string DefaultVersion
        {
            get
            {
                return StandaloneUtilities.ShouldUseIdLookup4() ? "IL4" : "IL3";
            }
        }

        /// <summary>
        /// Rebuilds the tools menu from m_argMap. It runs from the constructor, and from SetArgs
        /// when one of the menu-related keys is TRUE. The order is: lookup entry, optional Use
        /// Multiple IDs, separator, Clear List, then the Sort List submenu unless REMOVE_SORT_MENU
        /// is TRUE.
        /// </summary>
        private void CreateQuickActionMenu()
        {
            m_itemOrganizer.ToolsMenuItems.Clear();
            m_itemOrganizer.ToolsMenuItems.Add(m_utils.CreateMenuItem("Identifier Lookup...", (object o, RoutedEventArgs e) =>
            {
                // The lambda reads m_argMap at click time, so the lookup always sees the args
                // current when the item is clicked.
                LaunchIdentifierLookup(IdentifierLookupCompleted, m_argMap);
            }, ""));

            string rval;
            if (FindArg("ADD_MULTI_IDS_MENU_ITEM", out rval) && rval == "TRUE")
            {
                m_multipleIdsMenuItem = m_utils.CreateMenuItem("Use Multiple IDs", ClickUseMultipleIds, "");
                m_itemOrganizer.ToolsMenuItems.Add(m_multipleIdsMenuItem);
                string state;
                // When SET_MULTI_IDS_MENU_ITEM_STATE is absent, state is null: the check mark is
                // cleared and m_bReturnAllIdents keeps its value.
                if(FindArg("SET_MULTI_IDS_MENU_ITEM_STATE", out state))
                {
                    m_bReturnAllIdents = state == "TRUE" ? true: false;
                }
                m_multipleIdsMenuItem.IsChecked = state == "TRUE";
            }

            m_itemOrganizer.ToolsMenuItems.Add(new Separator());
            m_itemOrganizer.ToolsMenuItems.Add(m_utils.CreateMenuItem("Clear List", ClickClearTickers, ""));

            string tmp;
            // With the sort submenu removed the list stays unsorted, because no menu entry can
            // change m_sortType.
            if (FindArg("REMOVE_SORT_MENU", out tmp) && tmp == "TRUE")
            {
                m_sortType = SortType.eSORT_NO_SORTING;
            }
            else
            {
                var subMenu = m_utils.CreateMenuItem("Sort List", Noop, "");
                subMenu.Items.Add(m_utils.CreateMenuItem("Ascending By ID", ClickAscendById, ""));
                subMenu.Items.Add(m_utils.CreateMenuItem("Descending By ID", ClickDescendById, ""));

                // The return value is ignored; an absent key leaves tmp null, so the name-sorting
                // entries are added.
                FindArg("DISABLE_NAMES", out tmp);
                if (tmp != "TRUE")
                {
                    subMenu.Items.Add(m_utils.CreateMenuItem("Ascending By Name", ClickAscendByName, ""));
                    subMenu.Items.Add(m_utils.CreateMenuItem("Descending By Name", ClickDescendByName, ""));
                }

                subMenu.Items.Add(new Separator());

                // Kept in a field so that InitializeWidget can restore it as the checked sort
                // entry when the widget is reset.
                m_noSortingMenuItem = (m_utils.CreateMenuItem("No Sorting", ClickNoSorting, ""));
                m_noSortingMenuItem.IsChecked = true;
                subMenu.Items.Add(m_noSortingMenuItem);

                m_itemOrganizer.ToolsMenuItems.Add(subMenu);
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Symbol of the checked item as reported by the organizer.
        /// </summary>
        public string GetCurrentIdent()
        {
            return m_itemOrganizer.GetSelectedItemSymbol();
        }

        /// <summary>
        /// Delegates to the organizer. IdentifierLookupCompleted and OnMenuItemRecalc compare the
        /// list against results through the organizer methods directly.
        /// </summary>
        public List<string> GetAllIdents()
        {
            m_itemOrganizer.GetAllIdents(out List<string> result);
            return result;
        }

        public List<string> GetAllIdentsInOrder()
        {
            m_itemOrganizer.GetAllIdentsInOrder(out List<string> result);
            return result;
        }

        /// <summary>
        /// Returns the field's list instance itself. The next completed lookup calls Clear on that
        /// instance before storing a new one, so a list obtained earlier is emptied at that point.
        /// </summary>
        public List<string> GetIDLookupIdents()
        {
            return m_listLastIDLookupResults;
        }

        /// <summary>
        /// The API returns the portfolio contents as an array of objects, and each element is cast
        /// to string in array order.
        /// </summary>
        public List<string> GetPortfolioIdents(string filename, bool bFromLatestDate)
        {
            List<string> result = new List<string>();
            m_widgetApi.GetPortfolioIdents(filename, bFromLatestDate, out object vecInventory);
            foreach (object ident in vecInventory as Array)
            {
                result.Add((string)ident);
            }
            return result;
        }

        public bool IsValid(string identifier)
        {
            m_widgetApi.IsValid(identifier, out bool result);
            return result;
        }

        /// <summary>
        /// Reads the text straight from the typeahead template's PART_EditableTextBox, so the
        /// template must already be applied.
        /// </summary>
        public string GetCurrentText()
        {
            return GetEditBoxText();
        }

        public IDWidgetTypeaheadControl GetTypeaheadControl()
        {
            return this.editBox;
        }

        /// <summary>
        /// Add list of identifiers to list
        /// </summary>
        /// <param name="identifiers"></param>
        /// <returns></returns>
        public bool AddIdentsArray(List<string> identifiers)
        {
            // Same result as AddIdentsImpl: false for an empty list, in no-lookup mode, or when
            // the max-ID cap cut the batch short; true immediately in async mode.
            return AddIdentsImpl(identifiers, null);
        }

        /// <summary>
        /// Add list of identifiers to list
        /// </summary>
        /// <param name="identifiers">comman separated list of identifiers</param>
        /// <returns></returns>
        public bool AddIdentsStr(string identifiers, System.Action<List<string>> postProcess = null)
        {
            // Splits on both comma and space with empty entries dropped, so "IBM, MSFT" becomes
            // ["IBM", "MSFT"]; calling Split on a null string throws NullReferenceException.
            var identStrList = identifiers.Split(new char[] { ',', ' ' },
                                                    StringSplitOptions.RemoveEmptyEntries).ToList();
            return AddIdentsImpl(identStrList, postProcess);
        }

        /// <summary>
        /// Sets list of Identifiers after clearing list
        /// </summary>
        /// <param name="identifiers"></param>
        /// <returns></returns>
        public bool SetIdentsArray(List<string> identifiers)
        {
            // The list is cleared even when the add that follows returns false.
            ClearWidget();
            return AddIdentsImpl(identifiers, null);
        }

        /// <summary>
        /// Sets list of Identifiers after clearing list
        /// </summary>
        /// <param name="identifiers"></param>
        /// <returns></returns>
        public bool SetIdentsStr(string identifiers)
        {
            // Clears first and then goes through AddIdentsStr, so the same comma or space
            // splitting applies.
            ClearWidget();
            return AddIdentsStr(identifiers);
        }

        /// <summary>
        /// Computes the maximum prefix (initial sublist) of searchIn which is a search of searchFor.
        /// </summary>
        /// <param name="searchIn">starting list to find longest subset of searchFor.</param>
        /// <param name="searchFor">Subset to be searched for </param>
        /// <param name="toBeRemoved">Those elements of searchIn not in initial searchFor.</param>
        /// <returns>The subset of original list that shares a common initial sublist with searchIn</returns>
        private List<string> LongestInitialSubset(List<string> searchIn, List<string> searchFor, out List<string> toBeRemoved)
        {
            // Walks searchIn once and advances in searchFor only on an exact, case-sensitive
            // match. Matches make up the result, and skipped elements of searchIn go to
            // toBeRemoved. Elements of searchIn left after searchFor runs out are in neither list.
            // Example: searchIn [A,X,B,C], searchFor [A,B] gives [A,B], toBeRemoved [X], and C is
            // not visited.
            var initSubset = new List<string>();
            toBeRemoved = new List<string>();

            var idxSearchIn = 0;
            // idxSearchFor moves forward only on a match, so the loop stops once either list runs out.
            for (var idxSearchFor = 0;
                 idxSearchIn < searchIn.Count && idxSearchFor < searchFor.Count;
                 idxSearchIn++)
            {
                if (searchIn[idxSearchIn] == searchFor[idxSearchFor])
                {
                    initSubset.Add(searchFor[idxSearchFor]);
                    ++idxSearchFor;
                }
                else
                {
                    toBeRemoved.Add(searchIn[idxSearchIn]);
                }
            }
            return initSubset;
        }

        /// <summary>
        /// Impl for AddIdentsArray and AddIdentsStr
        /// </summary>
        /// <param name="identifiers"></param>
        /// <returns></returns>
        private bool AddIdentsImpl(List<string> identifiers, System.Action<List<string>> postProcess = null)
        {
            // Resolution needs at least one identifier, and no-lookup mode never adds to the list.
            if (identifiers.Count == 0 || m_bNoLookupMode)
            {
                return false;
            }

            // In async mode the call returns true before anything is resolved. The real outcome
            // reaches listeners through AddOpStarted and AddOpFinished, and the postProcess runs
            // later on the UI thread.
            if (m_argMap.ContainsKey("RESOLVE_ASYNC") && m_argMap["RESOLVE_ASYNC"] == "TRUE")
            {
                Task.Factory.StartNew(() =>
                    {
                        AddIdentsHelper(identifiers, postProcess);
                    });

                return true;
            }
            else
            {
                // Synchronous path: resolve and insert on the calling thread, returning whether
                // the max-ID cap was respected.
                var resolvedIds = AddIdentsResolve(identifiers, out List<string> postProcessIdents);
                return AddIdentsInsert(resolvedIds, postProcess, postProcessIdents);
            }
        }

        /// <summary>
        /// Runs on the worker task. AddOpStarted is raised on that worker thread. Resolution also
        /// runs there, and then Dispatcher.Invoke blocks the worker until the insert has finished
        /// on the UI thread, since items are bound to UI elements.
        /// </summary>
        private void AddIdentsHelper(List<string> identifiers, System.Action<List<string>> postProcess = null)
        {
            FireAddOpStarted();
            var resolvedIds = AddIdentsResolve(identifiers, out List<string> postProcessIdents);
            this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal,
                new System.Action(() => AddIdentsInsert(resolvedIds, postProcess, postProcessIdents)));
        }

        /// <summary>
        /// The API resolves all identifiers in one call and returns a JSON array of IdInfo. Entries
        /// that carry portfolio info with constituents are expanded into one IdInfo per
        /// constituent, with only m_basicIdInfo set; other entries are kept as they are.
        /// postProcessIdents collects each m_output in the same order without filtering. Example:
        /// ["P1","IBM"], where P1 holds [A,B], gives [A,B,IBM] for both lists.
        /// </summary>
        private List<IdInfo> AddIdentsResolve(List<string> identifiers, out List<string> postProcessIdents)
        {
            postProcessIdents = new List<string>();
            m_widgetApi.Resolve(identifiers.ToArray(), out object resolvedIdJson);

            var resolvedIdList = JsonConvert.DeserializeObject<List<IdInfo>>((string)resolvedIdJson);
            var idInfoList = new List<IdInfo>();
            foreach (var resolvedId in resolvedIdList)
            {
                var easyRead = resolvedId;
                if (easyRead.m_hasPortInfo &&
                    easyRead.m_portInfo.m_idents != null &&
                    easyRead.m_portInfo.m_idents.Count > 0)
                {
                    foreach (var basicIdInfo in easyRead.m_portInfo.m_idents)
                    {
                        IdInfo info = new IdInfo();
                        info.m_basicIdInfo = basicIdInfo;
                        idInfoList.Add(info);
                        postProcessIdents.Add(basicIdInfo.m_output);
                    }
                }
                else
                {
                    idInfoList.Add(easyRead);
                    postProcessIdents.Add(easyRead.m_basicIdInfo.m_output);
                }
            }

            return idInfoList;
        }

        /// <summary>
        /// Adds resolved identifiers while keeping the list free of duplicates. retAddIdents
        /// gathers each distinct non-empty output of the batch, including ones already in the list,
        /// which are checked again but not re-added. New ones are grouped by upper-cased class and
        /// then inserted group by group. Returns false when the cap stopped the batch.
        /// </summary>
        private bool AddIdentsInsert(List<IdInfo> resolvedIds, System.Action<List<string>> p_postProcess, List<string> p_postProcessIdents)
        {
            string maxIdsError = string.Empty;
            var categoryMap = new Dictionary<string, List<Item>>();
            var retAddIdents = new List<string>();
            var hashAdded = new HashSet<string>();

            foreach (var idInfo in resolvedIds)
            {
                var idInfoBasic = idInfo.m_basicIdInfo;
                // hashAdded drops repeats within this batch, and empty outputs from failed
                // resolutions are skipped.
                if (!string.IsNullOrEmpty(idInfoBasic.m_output) && !hashAdded.Contains(idInfoBasic.m_output))
                {
                    retAddIdents.Add(idInfoBasic.m_output);
                    hashAdded.Add(idInfoBasic.m_output);

                    if (!m_itemOrganizer.Contains(idInfoBasic.m_output))
                    {
                        // Identifiers already present also occupy a place in retAddIdents, so they
                        // count toward the cap. Example: m_maxIds 5 with 3 items and new A, B, C:
                        // A gives 4 and B gives 5, but C gives 6, so C is dropped, the loop stops,
                        // A and B are still added, and false is returned.
                        if (m_clientParams.m_maxIds > -1 && (m_itemOrganizer.GetCount() + retAddIdents.Count) > m_clientParams.m_maxIds)
                        {
                            maxIdsError = "The maximum number of IDs have been added. No more can be added. This operation may not have fully succeeded";
                            retAddIdents.Remove(idInfoBasic.m_output);
                            break;
                        }

                        // With categories off, or in a comparison widget, every new item goes into
                        // the single empty-name category.
                        if (!m_bEnableCategories || m_bComparisonWidget)
                        {
                            idInfoBasic.m_class = "";
                        }

                        // Categories are keyed upper-case, so "Equity" and "EQUITY" share one
                        // group; m_class must not be null here.
                        if (!categoryMap.ContainsKey(idInfoBasic.m_class.ToUpper()))
                        {
                            categoryMap.Add(idInfoBasic.m_class.ToUpper(), new List<Item>());
                        }

                        categoryMap[idInfoBasic.m_class.ToUpper()].Add(new Item(m_itemOrganizer)
                        {
                            Name = string.IsNullOrEmpty(idInfoBasic.m_name) ? string.Empty : idInfoBasic.m_name,
                            Symbol = idInfoBasic.m_output,
                            CategoryName = idInfoBasic.m_class.ToUpper()
                        });
                    }
                }
            }

            // Items are inserted one category group at a time, so an identifier's place in the
            // list follows its group rather than its position in the batch.
            foreach (string key in categoryMap.Keys)
            {
                foreach (Item item in categoryMap[key])
                {
                    m_itemOrganizer.AddItem(item, key);
                }
            }

            // Reset the checkboxes to match the identifier list (no need to trigger the identifier changed event)
            var fireBase = m_bFireEventEnabled;
            m_bFireEventEnabled = false;
            // In multi-check mode every identifier of the batch is checked. Otherwise only the
            // last one is checked, which makes it the selection.
            if (m_itemOrganizer.MultiCheckMode())
            {
                foreach (var ident in retAddIdents)
                {
                    m_itemOrganizer.FindItemBySymbol(ident).IsChecked = true;
                }
            }
            else if (retAddIdents.Count > 0)
            {
                m_itemOrganizer.FindItemBySymbol(retAddIdents.Last()).IsChecked = true;
            }
            m_bFireEventEnabled = fireBase;

            // The callback receives every resolved output of the batch, including duplicates, ones
            // already present and ones dropped by the cap, not only those inserted.
            if (p_postProcess != null)
            {
                p_postProcess(p_postProcessIdents);
            }

            // Only the async path raised AddOpStarted, so only that mode reports completion and
            // the cap message here.
            if (m_argMap.ContainsKey("RESOLVE_ASYNC") && m_argMap["RESOLVE_ASYNC"] == "TRUE")
            {
                FireAddOpFinished(string.IsNullOrEmpty(maxIdsError), maxIdsError);
            }

            // A newly added portfolio may call for the ALL_SELECTED_PORTFOLIOS pseudo-entry.
            HandleAllSelectedPortfolioTickerAfterAddingItem();

            return string.IsNullOrEmpty(maxIdsError);
        }

        private void HandleAllSelectedPortfolioTickerAfterAddingItem()
        {// Add if required
            // Inserts the pseudo-entry at most once, and only when the arg enabled it and a real
            // portfolio is now in the list.
            if (m_hasALL_SELECTED_PORTS && HasPortfolioInList() && !ALL_SELECTED_PORTS_SHOWN)
            {
                InsertALL_SELECTED_PORTS();
            }
        }

        /// <summary>
        /// Only empties the text and unchecks all items; the list keeps its contents.
        /// </summary>
        public void ClearBox()
        {
            SetEditBoxText("");
            m_itemOrganizer.UncheckAllItems();
        }

        /// <summary>
        /// Removes every item and raises no event; callers such as ClickClearTickers and
        /// SwapCurrentText raise ClearedWidget themselves when needed. Relative and comparison
        /// widgets also reset their benchmark menu.
        /// </summary>
        public void ClearWidget()
        {
            ClearBox();
            m_itemOrganizer.Clear();
            SetEditBoxText("");
            if (!m_bComparisonWidget &&
                !m_bRelativeWidget)
            {
                m_itemOrganizer.UncheckAllItems();
            }
            else
            {
                m_benchmarkLookupMenu.ResetMenu();
            }
        }

        public Dictionary<string, string> GetArgs()
        {
            // Returns the live dictionary, so changes a caller makes to it are seen by later
            // lookups and menu updates.
            return m_argMap;
        }

        /// <summary>
        /// Applies host configuration exactly once, and the string[] overload also ends up here.
        /// The order is: reset to defaults with a new API object, pass the raw args to that API,
        /// reread and compare the client params, merge each arg into m_argMap and act on the
        /// recognised keys, rebuild the quick menu if needed, then queue the benchmark menu update.
        /// </summary>
        public virtual void SetArgs(Dictionary<string, string> args)
        {
            if (m_calledSetArgs)
            {
                return;
            }
            m_calledSetArgs = true;

            InitializeWidget(false);

            // The args reach the API before the client params are read back and compared below.
            SetWidgetArgs(args);

            bool clientParamsChanged = false;
            object paramsString;
            m_widgetApi.GetClientParams(out paramsString);
            ClientParams newClientParams;
            StructMethods.UnpackClientParams(paramsString as string, out newClientParams);
            var typeaheadAdditionalParams = "";
            if (!newClientParams.Equals(m_clientParams))
            {
                m_clientParams = newClientParams;
                clientParamsChanged = true;
            }

            if (clientParamsChanged)
            {
                // m_taUrlParam is split into &-separated name=value pairs. The app_id value
                // becomes the search params, and each other pair is appended with a leading
                // ampersand. Example: "app_id=abc&lang=en&x=1" gives searchParams "abc" and
                // additional "&lang=en&x=1".
                var splitParams = m_clientParams.m_taUrlParam.Split(new string[] { "&" }, StringSplitOptions.None).Select(s => s.Split('='));
                string searchParams = "";

                foreach (string[] valPairs in splitParams)
                {
                    if (valPairs[0] == "app_id")
                    {
                        searchParams = valPairs[1];
                    }
                    else
                    {
                        typeaheadAdditionalParams += "&" + valPairs[0] + "=" + valPairs[1];
                    }
                }
                // Before load the values are saved; WidgetLoaded applies them once the control has
                // loaded.
                if (this.IsLoaded)
                {
                    SetTypeaheadSearchParams(searchParams);
                    SetTypeaheadAdditionalParams(typeaheadAdditionalParams);
                }
                else
                {
                    m_savedTypeaheadParams = searchParams;
                    m_savedTypeaheadAdditionalParams = typeaheadAdditionalParams;
                }
            }

            BenchmarkMenu.BenchmarkMenuParams benchmarkMenuParams = m_benchmarkLookupMenu.GetBenchmarkMenuParams();

            bool argsForQuickMenu = false;
            bool constructBenchmarkMenu = true;
            foreach (var param in args)
            {
                var key = param.Key;
                var value = param.Value;

                // Every arg overwrites the default in m_argMap, including keys not handled below,
                // which are kept only for the lookup dialog and benchmark menu.
                m_argMap[key] = value;

                if ("WIDGET_TYPE" == key)
                {
                    if ("WIDGET_TYPE_RELATIVE" == value)
                    {
                        m_bRelativeWidget = true;
                        this.benchmarkMenu.ToolTip = "Select Benchmark";
                    }
                    else if ("WIDGET_TYPE_COMPARISON" == value)
                    {
                        m_bComparisonWidget = true;
                        this.benchmarkMenu.ToolTip = "Select Identifier(s)";
                    }
                }
                else if ("ILTYPESTRING" == key)
                {
                    SetAppModelILTypeFlag(value);
                }
                else if ("ILTYPEpublic const string" == key)
                {
                    SetAppModelILTypeFlag(value);
                }
                else if ("WIDGET_TITLE" == key)
                {
                    SetDefaultWidgetText(value);
                }
                else if ("WIDGET_WIDTH" == key)
                {
                    double widgetWidth = Convert.ToDouble(value);

                    //if widget width was set, do not want to modify the width of the widget
                    if (widgetWidth > -1 && widgetWidth < 2000)
                    {
                        SetWidth(this.Width);
                    }
                }
                else if ("WIDGET_TOOLTIP" == key)
                {
                    this.m_CmbToolTip = value;
                    this.editBox.ToolTip = value;
                    this.dialogButton.ToolTip = value;
                }
                else if ("ALL_SELECTED_PORTS" == key && "TRUE" == value)
                {
                    // Only enables the pseudo-entry. It appears when a portfolio is first added,
                    // through HandleAllSelectedPortfolioTickerAfterAddingItem.
                    m_hasALL_SELECTED_PORTS = true;
                }
                else if ("ALL_COMPANIES" == key && "TRUE" == value)
                {
                    // ALL_COMPANIES is inserted at once, checked, shown in the box and announced
                    // through IdentifierChanged.
                    m_hasALL_COMPANIES = true;
                    InsertALL_COMPANIES();
                }
                else if ("WIDGET_BASIC_MODE" == key && "TRUE" == value)
                {
                    // Basic mode is one-way: it hides the padding columns, tools button and dialog
                    // button, and shrinks the edit box's right margin to 2.
                    if (!m_bBasicMode)
                    {
                        m_bBasicMode = true;
                        paddingColumnRight.Visibility = Visibility.Collapsed;
                        paddingColumnLeft.Visibility = Visibility.Collapsed;
                        toolsButton.Visibility = Visibility.Collapsed;
                        dialogButton.Visibility = Visibility.Collapsed;
                        var editBoxMargin = editBox.Margin;
                        editBoxMargin.Right = 2;
                        editBox.Margin = editBoxMargin;
                    }
                }
                else if ("WIDGET_SCRIPTBUILDER_MODE" == key && "TRUE" == value)
                {
                    // Script-builder mode turns on no-select, turns on firing after sorts, and
                    // hides the dialog button.
                    if (!m_bNoSelectMode)
                    {
                        m_bNoSelectMode = true;
                        m_itemOrganizer.SetNoSelect(true);
                    }
                    if (!m_bFireSortMode)
                    {
                        m_bFireSortMode = true;
                    }
                    dialogButton.Visibility = Visibility.Collapsed;
                }
                else if (("ADD_UNIV_LOOKUP" == key && "TRUE" == value) ||
                    ("ADD_UNIV_CREATE_COMPOSITE" == key && "TRUE" == value) ||
                    ("ADD_EDGAR_LOOKUP" == key && "TRUE" == value) ||
                    ("ADD_MULTI_IDS_MENU_ITEM" == key && "TRUE" == value) ||
                    ("REMOVE_SORT_MENU" == key && "TRUE" == value) ||
                    ("DISABLE_NAMES" == key && "TRUE" == value))
                {
                    // These keys only shape the tools menu, so it is rebuilt once after the loop
                    // instead of for each key.
                    argsForQuickMenu = true;
                }
                else if (key == "CREATE_BENCHMARK_MENU" && "FALSE" == value)
                {
                    constructBenchmarkMenu = false;
                }
                else if (key == "RETURN_ALL_IDENTS" && "TRUE" == value)
                {
                    m_bReturnAllIdents = true;
                }
                else if (key == "IL_VERSION")
                {
                    SetAppModelILTypeFlag(value);
                }
            }

            if (argsForQuickMenu)
            {
                CreateQuickActionMenu();
            }

            // BeginInvoke defers the benchmark menu build until after SetArgs returns, so it sees
            // the fully merged m_argMap.
            if (UseBenchmarkMenu && constructBenchmarkMenu)
            {
                this.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal,
                    new System.Action(() =>
                    {
                        UpdateBenchMarkMenu();
                    }));
            }
        }

        private void UpdateBenchMarkMenu()
        {
            // The params object is configured fluently: the current args go in and the launch
            // params are reset before the menu is rebuilt.
            BenchmarkMenu.BenchmarkMenuParams benchmarkMenuParams = m_benchmarkLookupMenu.GetBenchmarkMenuParams();
            m_benchmarkLookupMenu.UpdateBenchmarkMenu(benchmarkMenuParams
                                                .SetWidgetArgs(m_argMap)
                                                .ResetLaunchParams());
        }

        /// <summary>
        /// Flattens the dictionary into KEY=VALUE strings for the API; {"A":"1"} becomes ["A=1"].
        /// </summary>
        private void SetWidgetArgs(Dictionary<string, string> args)
        {
            var argsArray = new List<string>();
            foreach (var item in args)
            {
                argsArray.Add(item.Key + "=" + item.Value);
            }
            m_widgetApi.SetArgs(argsArray.ToArray());
        }

        public void SetArgs(string[] args)
        {
            var argsMap = new Dictionary<string, string>();
            for (int i = 0; i < args.Length; i++)
            {
                // Splits on every '=' but uses only the first two parts, so "A=B=C" stores A
                // mapped to B. Each entry must contain '=' for data[1] to exist, and later
                // duplicates replace earlier ones.
                string[] data = args[i].Split(new string[] { "=" }, StringSplitOptions.None);
                argsMap[data[0]] = data[1];
            }
            this.SetArgs(argsMap);
        }

        /// <summary>
        /// TryGetValue leaves rval null when the key is absent, and callers compare it with "TRUE".
        /// </summary>
        private bool FindArg(string argToFind, out string rval)
        {
            return this.m_argMap.TryGetValue(argToFind, out rval);
        }

        public void Enable()
        {
            this.IsEnabled = true;
        }


        public void Disable()
        {
            this.IsEnabled = false;
        }

        public void ShowWidget()
        {
            this.Visibility = Visibility.Visible;
        }

        public void HideWidget()
        {
            // Hidden keeps the layout space, and IsHidden reports true only for Hidden, not for
            // Collapsed.
            this.Visibility = Visibility.Hidden;
        }

        public bool IsHidden()
        {
            return this.Visibility == Visibility.Hidden;
        }

        public void SetDefaultWidgetText(string defaultText)
        {
            // Also stored as WIDGET_TITLE, so the args passed to the lookup dialog and benchmark
            // menu carry the same title.
            m_argMap["WIDGET_TITLE"] = defaultText;
            m_defaultWidgetText = defaultText;
            HintTextService.SetHintText(this.editBox.Widget, defaultText);
        }

        public void SetTooltip(string tooltip)
        {
            this.dialogButton.ToolTip = tooltip;
            this.editBox.ToolTip = tooltip;
        }

        /// <summary>
        /// Tries to focus now. If focus did not land and the control is disabled, the attempt is
        /// repeated once when IsEnabled next changes.
        /// </summary>
        public void TakeFocusWhenEnabled()
        {
            SetFocus(true);
            if (!this.IsKeyboardFocusWithin &&
                !this.IsEnabled)
            {
                _deferFocusTillEnabled = true;
            }
        }

        /// <summary>
        /// Tries to focus now. If focus did not land and the control is not visible, the attempt is
        /// repeated once when IsVisible next changes.
        /// </summary>
        public void TakeFocusWhenVisible()
        {
            SetFocus(true);
            if (!this.IsKeyboardFocusWithin &&
                !this.IsVisible)
            {
                _deferFocusTillVisible = true;
            }
        }

        private void IDWidgetWPFControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Complete focus process that was started in TakeFocusWhenVisible
            if (_deferFocusTillVisible)
            {
                _deferFocusTillVisible = false;
                // BeginInvoke lets the visibility change finish being processed before focus is
                // requested.
                this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    SetFocus(true);
                }));
            }
        }

        private void IDWidgetWPFControl_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Complete focus process that was started in TakeFocusWhenEnabled
            if (_deferFocusTillEnabled)
            {
                _deferFocusTillEnabled = false;
                // BeginInvoke lets the enabled change finish being processed before focus is
                // requested.
                this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    SetFocus(true);
                }));
            }
        }

        /// <param name="bHighlightText">True : if edit box should be highlighted; false : if edit box text should be cleared</param>
        public void SetFocus(bool bHighlightText)
        {
            // false means start fresh: the text is emptied and every item unchecked before
            // focusing.
            if (!bHighlightText)
            {
                SetEditBoxText("");
                m_itemOrganizer.UncheckAllItems();
            }
            // Before the edit box is loaded, focusing is recorded and WidgetLoaded replays it with
            // the same highlight flag.
            if(this.editBox.IsLoaded)
            {
                this.editBox.Focus();
            }
            else
            {
                this.m_deferredFocus = true;
                this.m_deferHighlightedText = bHighlightText;
            }
        }

        public bool HasFocus()
        {
            return this.IsKeyboardFocusWithin;
        }

        public double GetWidth()
        {
            // Sum of the four parts' ActualWidth values, which are zero until layout has run.
            return editBox.ActualWidth + dialogButton.ActualWidth + benchmarkMenu.ActualWidth + toolsButton.ActualWidth;
        }

        public void SetWidth(double newWidth)
        {
            // Adjusts only the edit box by the difference. Example: parts summing to 300 and
            // newWidth 350 add 50 to editBox.Width.
            this.editBox.Width += (newWidth - GetWidth());
        }

        public virtual void SetLocalExchange(string localExchange)
        {
            m_widgetApi.SetLocalExchange(localExchange);
        }

        public void SetControllerIDLookupFlag(string idLookupFlag)
        {
            // Stored only in m_argMap, where the lookup dialog and benchmark menu read it when
            // they are next launched or rebuilt.
            m_argMap["CONTROLLER_ID_LOOKUP_FLAG"] = idLookupFlag;
        }

        public void SetAppModelILTypeFlag(string ilTypeFlag)
        {
            m_argMap["ILTYPESTRING"] = ilTypeFlag;
            m_AppModelILTypeFlag = ilTypeFlag;
        }

        public void SetAppModelILArgs(string ilArgs)
        {
            // Expects comma-separated KEY=VALUE pairs; "A=1,B=2" stores A mapped to 1 and B mapped
            // to 2, and each pair must contain '='.
            foreach (var arg in ilArgs.Split(new string[] { "," }, StringSplitOptions.None))
            {
                string[] data = arg.Split(new string[] { "=" }, StringSplitOptions.None);
                m_argMap[data[0]] = data[1];
            }
        }

        public void SetIsComboIDLookup(bool isComboIDLookup)
        {
            // Kept as a TRUE/FALSE string, the form that every m_argMap flag check compares
            // against.
            m_argMap["ADD_UNIV_LOOKUP"] = (isComboIDLookup ? "TRUE" : "FALSE");
        }

        public void SetAddEdgarLookup(bool addEdgarLookup)
        {
            m_argMap["ADD_EDGAR_LOOKUP"] = (addEdgarLookup ? "TRUE" : "FALSE");
        }

        public void SetUseMarqueeLookup(bool useMarqueeLookup)
        {
            m_argMap["USE_MARQUEE_LOOKUP"] = (useMarqueeLookup ? "TRUE" : "FALSE");
        }

        /// <summary>
        /// Runs generic commands on the ID Widget. First, passes the input to the widget API. Then, handles each command on the ID Widget.
        /// </summary>
        /// <param name="input">Either a string or an array of strings commands for running</param>
        /// <returns>An error wrapper holding E_INVALIDARG (2147942487) if invalid parameters entered.
        /// If the command does not return a result, returns null.</returns>
        public object RunCommand(object input)
        {
            var inputParams = new List<string>();
            m_widgetApi.RunCommand(input, out object resultFromIL);

            if (input is string)
            {
                inputParams.Add(((string)input));
            }
            else if ((input is System.Array))
            {
                // Only the first element's type is checked; the rest are cast to string as they
                // are copied.
                if (((object[])input)[0] is string)
                {
                    foreach (var inputItem in ((object[])input))
                    {
                        inputParams.Add((string)inputItem);
                    }
                }
                else
                {
                    return new ErrorWrapper(-2147024809);
                }
            }
            else
            {
                return new ErrorWrapper(-2147024809);
            }


            bool benchmarkRecalc = false;
            object variant = null;
            foreach (var command in inputParams)
            {
                HandleCommand(command, out variant, ref benchmarkRecalc);
                if (variant is ErrorWrapper)
                {
                    break;
                }
            }

            if (benchmarkRecalc)
            {
                // The initial selection is applied only when the menu defines one and the list is
                // empty.
                var initialSel = m_benchmarkLookupMenu.GetBenchmarkMenuParams().m_iInitialSel != "" &&
                                 m_itemOrganizer.GetCount() <= 0;
                m_benchmarkLookupMenu.RecalculateMenuSelections(
                    m_benchmarkLookupMenu.GetBenchmarkMenuParams().SetWidgetArgs(m_argMap),
                    initialSel);
            }
            return variant;
        }

        /// <summary>
        /// Each command has the form NAME=VALUE and is split on '='. Cases that read
        /// splittedParams[1] need the value part. Empty or unknown names produce an ErrorWrapper.
        /// </summary>
        private void HandleCommand(string command, out object variant, ref bool benchmarkRecalc)
        {
            variant = null;

            if (string.IsNullOrEmpty(command))
            {
                variant = new ErrorWrapper(-2147024809);
                return;
            }

            var splittedParams = command.Split(new string[] { "=" }, StringSplitOptions.None);
            switch (splittedParams[0])
            {
                case "GET_BENCHMARK_IDENTS":
                    var currentMenuIdents = new List<string>();
                    m_benchmarkLookupMenu.GetMenuIdents(ref currentMenuIdents);
                    // Menu identifiers go through SymbologyOnlyConversion before being returned,
                    // the same as for GET_BENCHMARK_MENU_ITEM_IDENTS.
                    m_widgetApi.SymbologyOnlyConversion(currentMenuIdents.ToArray(), true, out object retVals);
                    variant = retVals;
                    break;

                case "ENABLE_NOTIFICATIONS":
                    if (!string.IsNullOrEmpty(splittedParams[1]))
                    {
                        // Any non-empty value other than FALSE enables notifications; an empty
                        // value is an error.
                        m_bNotificationsEnabled = !("FALSE" == splittedParams[1]);
                        variant = true;
                    }
                    else
                    {
                        variant = new ErrorWrapper(-2147024809);
                    }
                    break;

                case "GET_BENCHMARK_MENU_ITEMS":
                    var currentMenuSelections = new List<string>();
                    m_benchmarkLookupMenu.GetMenuSelections(ref currentMenuSelections);
                    variant = currentMenuSelections.ToArray();
                    break;

                case "SET_BENCHMARK_MENU_ITEMS":
                case "SET_BENCHMARK_MENU_ITEMS_AND_CALC":
                    // Selections are separated by space-comma: "SET_BENCHMARK_MENU_ITEMS=A ,B"
                    // yields {A, B}. A plain comma without the space does not split.
                    var depCombo = new HashSet<string>(splittedParams[1].Split(new string[] { " ," }, StringSplitOptions.None));
                    if (splittedParams[0] == "SET_BENCHMARK_MENU_ITEMS_AND_CALC")
                    {
                        // For the _AND_CALC form, identifiers that came from selections being
                        // dropped are removed from the list before the new selections are set, and
                        // a recalculation is requested.
                        benchmarkRecalc = true;

                        var currentMenuSel = new List<string>();
                        m_benchmarkLookupMenu.GetMenuSelections(ref currentMenuSel);
                        var currentHashSel = new HashSet<string>(currentMenuSel);
                        currentHashSel.ExceptWith(depCombo);
                        var selToRemove = new List<string>();

                        foreach (string val in currentHashSel)
                        {
                            var currentSelectionIdents = new List<string>();
                            m_benchmarkLookupMenu.GetCurrentMenuSelectionResults(val, ref currentSelectionIdents);
                            selToRemove.AddRange(currentSelectionIdents);
                        }
                        m_itemOrganizer.RemoveListIdents(selToRemove);
                    }
                    m_benchmarkLookupMenu.SetMenuSelections(depCombo.ToList());
                    variant = true;
                    break;

                case "GET_BENCHMARK_MENU_ITEM_IDENTS":
                    if (!string.IsNullOrEmpty(splittedParams[1]))
                    {
                        var menuSelection = new List<string>();
                        m_benchmarkLookupMenu.GetCurrentMenuSelectionResults(splittedParams[1], ref menuSelection);
                        m_widgetApi.SymbologyOnlyConversion(menuSelection.ToArray(), true, out object retObj);
                        variant = retObj;
                    }
                    break;

                case "APPEND_EDIT_CHAR":
                    if (!string.IsNullOrEmpty(splittedParams[1]))
                    {
                        // SetFocus(false) first empties the box and unchecks every item. Only the
                        // first character of the value is then appended, so APPEND_EDIT_CHAR=XYZ
                        // adds X.
                        this.SetFocus(false);
                        var text = GetEditBoxText();
                        SetEditBoxText(text + splittedParams[1].ToCharArray()[0]);
                        variant = true;
                    }
                    break;

                case "SEND_ENTER_KEY":
                     // Behaves like pressing Enter: the current text goes through OnOk and the box
                     // keeps focus with its text highlighted.
                     this.OnOk(GetEditBoxText());
                    SetFocus(true);
                    variant = true;
                    break;

                case "UPDATE_APP_RETURN_VAL":
                case "UPDATE_APP_CURRENCY_VAL":
                case "UPDATE_APP_CURR_IDENT":
                case "UPDATE_APP_PRICE_DB":
                    // The key is stored without its UPDATE_ prefix, so UPDATE_APP_PRICE_DB=X sets
                    // m_argMap["APP_PRICE_DB"] to X, and the benchmark menu is recalculated.
                    m_argMap[splittedParams[0].Substring("UPDATE_".Length)] = splittedParams[1];
                    benchmarkRecalc = true;
                    variant = true;
                    break;

                case "SET_MULTI_IDS_MENU_ITEM_STATE":
                    // Multiple-ID mode and the menu check mark both follow the new value.
                    m_bReturnAllIdents = splittedParams[1] == "TRUE";
                    // A bare menu item is created when the tools menu has none, so the state can
                    // still be recorded and read.
                    if (m_multipleIdsMenuItem == null)
                    {
                        m_multipleIdsMenuItem = new System.Windows.Controls.MenuItem();
                    }
                    bool isChecked = splittedParams[1] == "TRUE" ? true : false;
                    m_multipleIdsMenuItem.IsChecked = isChecked;
                    FireUseMultipleIdsChanged(isChecked);
                    variant = true;
                    break;

                case "LAUNCH_DLG":
                    // IL is the only dialog this command can launch; any other value is an error.
                    if (splittedParams[1] == "IL")
                    {
                        LaunchIdentifierLookup(IdentifierLookupCompleted, m_argMap);
                        variant = true;
                    }
                    else
                    {
                        variant = new ErrorWrapper(-2147024809);
                    }
                    break;

                case "PARENT":
                    // Stored as PARENT, which the IL4 lookup path uses as OWNER_HWND when the
                    // window callback supplies none.
                    m_argMap[splittedParams[0]] = splittedParams[1];
                    variant = true;
                    break;

                default:
                    variant = new ErrorWrapper(-2147024809);
                    break;
            }
        }
        #endregion

        #region Public Events

        public event _DLorraNexEvents_AddOperationStartedHandler AddOpStarted;
        public event _DLorraNexEvents_AddOperationFinishedHandler AddOpFinished;
        public event _DLorraNexEvents_IdentifierChangedEventHandler IdentifierChanged;
        public event System.EventHandler ClearedWidget;
        public event _DLorraNexEvents_ValidateIdentEventHandler ValidateIdent;
        public event _DLorraNexEvents_UseMultipleIdsChangedEventHandler UseMultipleIdsChanged;

        private void FireAddOpStarted()
        {
            if (this.AddOpStarted != null)
            {
                // The args object is created only when a handler is attached; on the async path
                // this is raised on the worker thread.
                _DLorraNexEvents_AddOperationStartedEvent a =
                    new _DLorraNexEvents_AddOperationStartedEvent();
                this.AddOpStarted(this, a);
            }
        }

        private void FireAddOpFinished(bool success, string message)
        {
            if (AddOpFinished != null)
            {
                _DLorraNexEvents_AddOperationFinishedEvent args =
                    new _DLorraNexEvents_AddOperationFinishedEvent(success, message);
                AddOpFinished(this, args);
            }
        }

        /// <summary>
        /// Returns at once while m_bFireEventEnabled is false. An empty input raises the event with
        /// an empty list. In multiple-ID mode the whole list is sent; otherwise one identifier is
        /// sent: the selection if it is in vectIdents, else the first entry. Example: [A,B] with B
        /// selected sends [B]; with C selected it sends [A].
        /// </summary>
        private void FireIdentifierChangedWrapper(List<string> vectIdents)
        {
            if (!m_bFireEventEnabled)
            {
                return;
            }
            var idToReturn = new List<string>();
            if (vectIdents.Count > 0)
            {
                if (m_bReturnAllIdents)
                {
                    idToReturn = GetAllIdents();
                }
                else
                {
                    var itemSelectSymbol = m_itemOrganizer.GetSelectedItemSymbol();
                    idToReturn.Add(vectIdents.Contains(itemSelectSymbol)
                        ? itemSelectSymbol
                        : vectIdents[0]);
                }
            }

            FireIdentifierChanged(idToReturn);
            // The drop-down is closed after each notification unless m_closeDialog was cleared for
            // this one, and the flag is always re-armed.
            if (dialogButton.IsOpen && m_closeDialog)
            {
                dialogButton.IsOpen = false;
            }
            m_closeDialog = true;
        }

        /// <summary>
        /// The entry is added without an event, then checked, shown in the box and announced with
        /// the full identifier list.
        /// </summary>
        private void InsertALL_COMPANIES()
        {
            if (!m_hasALL_COMPANIES)
                return; // NOTHING TO DO!!

            if (!m_itemOrganizer.Contains("ALL_COMPANIES"))
            {
                m_itemOrganizer.InsertItem(-1, "All Companies", "ALL_COMPANIES", "", false/*Fire Event?*/);
            }

            m_itemOrganizer.FindItemBySymbol("ALL_COMPANIES").IsChecked = true;
            SetEditBoxText("ALL_COMPANIES");
            FireIdentifierChangedWrapper(GetAllIdents());
        }

        private void InsertALL_SELECTED_PORTS()
        {
            if (!m_hasALL_SELECTED_PORTS)
                return; // NOTHING TO DO!!
            // FindItemBySymbol returns null when the entry is absent, so the pseudo-entry is never
            // added twice.
            if (m_itemOrganizer.FindItemBySymbol("ALL_SELECTED_PORTFOLIOS") != null)
                return; // Already exists!!!


            m_itemOrganizer.InsertItem(-1, "All Selected Portfolios", "ALL_SELECTED_PORTFOLIOS", "", false/*Fire Event?*/);

            // A comparison widget keeps its box text as it is; otherwise the box shows the
            // selection after the insert.
            if (!m_bComparisonWidget)
            {
                string currentIdent = m_itemOrganizer.GetSelectedItemSymbol();
                SetEditBoxText(currentIdent);
            }
            ALL_SELECTED_PORTS_SHOWN = true;
        }

        private void RemoveALL_SELECTED_PORTS()
        {
            if (!m_hasALL_SELECTED_PORTS)
                return; // NOTHING TO DO!!
            Item item = m_itemOrganizer.FindItemBySymbol("ALL_SELECTED_PORTFOLIOS");
            if(item == null)
                return ;
            // After removal the box and events follow the organizer's new selection through
            // SwapCurrentText.
            m_itemOrganizer.RemoveItem(item);


            SwapCurrentText(m_itemOrganizer.GetSelectedItem());
            ALL_SELECTED_PORTS_SHOWN = false;
        }

        private void FireIdentifierChanged(List<string> identifiers)
        {
            if (this.IdentifierChanged != null)
            {
                _DLorraNexEvents_IdentifierChangedEvent args = new _DLorraNexEvents_IdentifierChangedEvent(identifiers);
                this.IdentifierChanged(this, args);
            }
        }

        private void FireClearedWidget()
        {
            if (this.ClearedWidget != null)
            {
                EventArgs args = new EventArgs();
                this.ClearedWidget(this, args);
            }
        }

        private void FireValidateIdent(string identToValidate, ref object isValid)
        {
            if (null != this.ValidateIdent)
            {
                // Handlers may change isValid on the args, and the value is copied back to the
                // caller's reference.
                _DLorraNexEvents_ValidateIdentEvent args = new _DLorraNexEvents_ValidateIdentEvent(identToValidate, isValid);
                this.ValidateIdent(this, args);
                isValid = args.isValid;
            }
        }

        private void FireUseMultipleIdsChanged(bool bChecked)
        {
            if (this.UseMultipleIdsChanged != null)
            {
                _DLorraNexEvents_UseMultipleIdsChangedEvent args =
                    new _DLorraNexEvents_UseMultipleIdsChangedEvent(bChecked);
                UseMultipleIdsChanged(this, args);
            }
        }

        #endregion

        #region Quick Actions

        private void ClickClearTickers(object sender, RoutedEventArgs e)
        {
            // Clears the list, closes the drop-down and raises ClearedWidget. The portfolio
            // pseudo-entry is then known to be gone, and ALL_COMPANIES is put back when enabled.
            ClearWidget();
            dialogButton.IsOpen = false;
            FireClearedWidget();

            if (m_hasALL_SELECTED_PORTS)
            {
                ALL_SELECTED_PORTS_SHOWN = false;
            }
            if (m_hasALL_COMPANIES && m_hasALL_COMPANIES)
            {
                InsertALL_COMPANIES();
            }
        }

        private bool HasPortfolioInList()
        {
            // Looks only in the first category group, Items[0], for a real portfolio, excluding
            // both pseudo-entries.
            if (m_itemOrganizer.Items[0] != null)
            {
                return m_itemOrganizer.Items[0].Items.Any(i => i.Symbol != "ALL_SELECTED_PORTFOLIOS" &&
                                                                i.Symbol != "ALL_COMPANIES" &&
                                                                i.CategoryName == "PORTFOLIOS");
            }
            return false;
        }

        private void HandleAllSelectedPortfolioTickerAfterRemovingItem()
        {// Remove if required
            // Removes the pseudo-entry once no real portfolio remains and it is currently shown.
            if (m_hasALL_SELECTED_PORTS && !HasPortfolioInList() && ALL_SELECTED_PORTS_SHOWN)
            {
                RemoveALL_SELECTED_PORTS();
            }
        }

        private void ClickRemoveTicker(object sender, RoutedEventArgs e)
        {
            // The drop-down stays open while rows are being deleted from it.
            m_closeDialog = false;
            // The remove button's DataContext is the row's Item; RemoveItem returns the item that
            // becomes selected afterwards.
            Item item = (sender as Button).DataContext as Item;
            Item pNewSelectedItem = m_itemOrganizer.RemoveItem(item);
            HandleAllSelectedPortfolioTickerAfterRemovingItem();
            SwapCurrentText(pNewSelectedItem);
        }

        /// <summary>
        /// Shows the new selection's symbol without raising an event. With no selection but items
        /// left, it clears the text and raises IdentifierChanged with the current identifier. With
        /// nothing left, it clears the widget and raises ClearedWidget.
        /// </summary>
        private void SwapCurrentText(Item newCurrentItem)
        {
            if (newCurrentItem != null)
            {
                SetEditBoxText(newCurrentItem.Symbol);
            }
            else
            {
                if (m_itemOrganizer.GetCount() > 0)
                {
                    SetEditBoxText(string.Empty);
                    FireIdentifierChangedWrapper(new List<string>(new string[] { GetCurrentIdent() }));
                }
                else
                {
                    ClearWidget();
                    FireClearedWidget();
                }
            }
        }

        /// <summary>
        ///  Returns true if an identifier was removed, false otherwise.
        ///  If fromIL is true, then the inputs are assumed to be from IL, otherwise they are converted.
        /// </summary>
        private bool RemoveIdents(List<string> listToRemove, bool fromIL = false)
        {
            if (listToRemove.Count == 0)
            {
                return false;
            }

            // Identifiers not coming from the lookup dialog are converted to the input form, the
            // form used as list symbols.
            if (!fromIL)//convert to input ident
            {
                List<string> convList;
                m_utils.ConvertInputIdents(listToRemove, true, out convList);
                listToRemove = convList;
            }

            var result = false;
            var pNewSelectedItem = m_itemOrganizer.GetSelectedItem();
            // The box text is updated after each removal, and the loop stops early once the list
            // is empty. Returns true when at least one identifier was found and removed.
            for (int i = 0; i < listToRemove.Count; i++)
            {
                Item item = m_itemOrganizer.FindItemBySymbol(listToRemove[i]);
                if (null != item)
                {
                    m_itemOrganizer.RemoveItem(item);
                    result = true;
                    SwapCurrentText(m_itemOrganizer.GetSelectedItem());
                    if (m_itemOrganizer.GetCount() == 0)
                    {
                        break;
                    }
                }
            }

            HandleAllSelectedPortfolioTickerAfterRemovingItem();
            return result;
        }

        /// <summary>
        /// Only relative and comparison widgets have a benchmark menu. A null list rebuilds it from
        /// m_argMap; otherwise the shared collection's contents are replaced with the given items.
        /// </summary>
        public void UpdateBenchMarkMenu(List<MenuItem> items)
        {
            if (UseBenchmarkMenu)
            {
                if (items == null)
                {
                    BenchmarkMenu.BenchmarkMenuParams benchmarkMenuParams = m_benchmarkLookupMenu.GetBenchmarkMenuParams();
                    m_benchmarkLookupMenu.UpdateBenchmarkMenu(benchmarkMenuParams
                                                        .SetWidgetArgs(m_argMap)
                                                        .ResetLaunchParams());
                }
                else
                {
                    m_itemOrganizer.BenchMarkMenuItems.Clear();
                    foreach (var item in items)
                    {
                        m_itemOrganizer.BenchMarkMenuItems.Add(item);
                    }
                }
            }
        }

        private void ClickIdentifierLookup(object sender, RoutedEventArgs e)
        {
            // Routes the menu click to the mouse overload with null args, so both entry points
            // behave the same.
            ClickIdentifierLookup(sender, null);
        }

        private void ClickIdentifierLookup(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // Widgets with a benchmark menu open the lookup from that menu instead.
            if (!UseBenchmarkMenu)
            {
                LaunchIdentifierLookup(IdentifierLookupCompleted, m_argMap);
                SetFocus(true);
            }
        }

        /// <summary>
        /// Returns null in the designer or for IL4 when asked to check, and also when creating or
        /// preparing the COM object throws COMException. Otherwise it returns the object after its
        /// Internal and GetOnline calls.
        /// </summary>
        private BelreVo_API GetBelreVoAPI(bool checkDesignModeOrIL4)
        {
            if (checkDesignModeOrIL4)
            {
                if (DesignerProperties.GetIsInDesignMode(this) || m_AppModelILTypeFlag.Contains("IL4"))
                {
                    return null;
                }
            }

            try
            {
                BelreVo_APIClass myBelreVo_API = new BelreVo_APIClass();
                ((IBelreVoAPIInternal)myBelreVo_API).Internal("IDWidget");
                ((IBelreVo)myBelreVo_API).GetOnline();

                return myBelreVo_API;
            }
            catch (System.Runtime.InteropServices.COMException)
            {
                return null;
            }
        }

        public void LaunchIdentifierLookup(System.Action<List<string>> callback, Dictionary<string, string> args)
        {
            // A lookup still running blocks a second one; the request is dropped rather than
            // queued.
            if (m_ilTask != null && m_ilTask.Status == TaskStatus.Running)
                return;

            // The dialog is created for each lookup that starts.
            m_identLookupDialog = new IdentifierLookupDlg(GetBelreVoAPI(true));

            if (Environment.Is64BitProcess)
                Utils.AllowSetForegroundWindow();

            // IL4 copies the args so that OWNER_HWND is added for this launch only, then runs the
            // whole dialog inside a Dispatcher.Invoke on the UI thread; the task only does the
            // marshalling. Other versions run the dialog on the worker task and marshal just the
            // callback.
            if (m_AppModelILTypeFlag.Contains("IL4"))
            {
                var argsCopy = new Dictionary<string, string>(args);
                nint hwnd = IntPtr.Zero;
                // The window callback takes priority; PARENT fills OWNER_HWND only when the
                // callback did not.
                if (m_officeWindowCallback != null 
                    && m_officeWindowCallback(out hwnd))
                {
                    argsCopy["OWNER_HWND"] = hwnd.ToString();
                }

                if (argsCopy.ContainsKey("PARENT") 
                    && !argsCopy.ContainsKey("OWNER_HWND"))
                {
                    argsCopy["OWNER_HWND"] = argsCopy["PARENT"];
                }

                m_ilTask = Task.Factory.StartNew(() =>
                {
                    this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal,
                    new System.Action<List<string>>((List<string> obj) =>
                    {
                        m_identLookupDialog.BuildLaunchArgs(m_AppModelILTypeFlag, argsCopy, this.GetAllIdents(), "WORKSTATION");
                        m_identLookupDialog.ConvertLaunchArgs();
                        m_identLookupDialog.Run();
                        m_identLookupDialog.PostRun();
                        // In this path the callback runs inside the same UI-thread action, right
                        // after the dialog closes.
                        callback(m_identLookupDialog.ListResults);
                    }), m_identLookupDialog.ListResults);
                });
            }
            else
            {
                m_ilTask = Task.Factory.StartNew(() =>
                {
                    m_identLookupDialog.BuildLaunchArgs(m_AppModelILTypeFlag, args, this.GetAllIdents(), "WORKSTATION");
                    m_identLookupDialog.ConvertLaunchArgs();
                    m_identLookupDialog.Run();
                    m_identLookupDialog.PostRun();
                    // The callback runs on the UI thread with the dialog's results after the
                    // dialog has closed on the worker thread.
                    this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal,
                            callback, m_identLookupDialog.ListResults);
                });
            }
        }

        public void IdentifierLookupCompleted(List<string> results)
        {
            // Null, empty, or a second entry of _CANCEL means the dialog produced nothing to
            // apply.
            if (null == results ||
                results.Count > 1 && results[1] == "_CANCEL" ||
                results.Count == 0)
            {
                return;
            }

            this.m_listLastIDLookupResults.Clear();

            // An IL3 dialog reporting _NOSELECTION empties the widget and raises ClearedWidget
            // instead of applying results.
            if (m_AppModelILTypeFlag == "IL3" && results.Count > 1 && results[1] == "_NOSELECTION")
            {
                this.ClearWidget();
                this.FireClearedWidget();
            }
            else
            {
                // The first entry is not an identifier and is dropped before the results are
                // compared with the list.
                results.RemoveAt(0);
                this.m_listLastIDLookupResults = results;

                this.m_itemOrganizer.GetAllIdentsInOrder(out List<string> tmpVect);
                // Keeps the longest in-order prefix shared by the list and the results, and
                // rebuilds the rest. Example: list [A,B,C], results [B,A,D]: C is removed, and
                // LongestInitialSubset([B,A,D],[A,B]) keeps [A] and marks B and D. B and D are
                // then removed if present and re-added after A.
                var vectToBeRemoved = tmpVect.Except(results).ToList();
                var vectToBeAdded = results.Except(tmpVect).ToList();
                var vectIntersection = tmpVect.Intersect(results).ToList();
                var commonInitSubset =
                        LongestInitialSubset(results, vectToBeRemoved.Count() > 0 ? vectIntersection : tmpVect, out List<string> toBeRemoved);

                // Events stay off through the removals and the add; finish turns them back on and
                // raises a single IdentifierChanged.
                m_bFireEventEnabled = false;
                RemoveIdents(vectToBeRemoved.Union(toBeRemoved).ToList(), true);

                System.Action finish = () =>
                {
                    m_itemOrganizer.GetAllIdentsInOrder(out List<string> vectAllItems);
                    // Rechecking the selection after an add makes the checkbox state match the new
                    // list before the final event.
                    if (vectToBeAdded.Count > 0)
                    {
                        m_itemOrganizer.GetSelectedItem().IsChecked = true;
                    }
                    m_bFireEventEnabled = true;

                    FireIdentifierChangedWrapper(vectAllItems);
                };
                // In async mode the final steps run once the idents have been inserted.
                bool deferred = false;
                // In sync mode postProcess runs inside AddIdentsImpl before deferred is assigned,
                // so it sees false and finish runs below. In async mode the insert is dispatched
                // to this UI thread and cannot run until this method returns, by which time
                // deferred is true, so postProcess calls finish.
                System.Action<List<string>> postProcess = (postIdents) =>
                {
                    m_benchmarkLookupMenu.UpdateMenuSelections(postIdents);
                    if (deferred)
                    {
                        finish();
                    }
                };
                // Only results outside the kept prefix are added, after Utils.GetFilteredResults
                // has filtered them.
                var filteredResults = Utils.GetFilteredResults(results.Except(commonInitSubset).ToList());
                    deferred = AddIdentsImpl(filteredResults, postProcess) &&
                               m_argMap.ContainsKey("RESOLVE_ASYNC") && m_argMap["RESOLVE_ASYNC"] == "TRUE";
                    // finish also runs right away when AddIdentsImpl returned false, for example
                    // when no identifiers remained to add.
                    if (!deferred)
                    {
                        finish();
                    }
                }
        }

        #endregion

        #region Quick Action Handlers

        private void ClickAscendById(object sender, RoutedEventArgs e)
        {
            m_sortType = SortType.eSORT_ASCENDING_BY_ID;
            // Each sort choice records m_sortType and then shares ClickSortHelper, which sorts,
            // ticks the chosen entry and raises IdentifierChanged.
            ClickSortHelper(e.Source as System.Windows.Controls.MenuItem);
        }

        private void ClickDescendById(object sender, RoutedEventArgs e)
        {
            m_sortType = SortType.eSORT_DESCENDING_BY_ID;
            ClickSortHelper(e.Source as System.Windows.Controls.MenuItem);
        }

        private void ClickAscendByName(object sender, RoutedEventArgs e)
        {
            m_sortType = SortType.eSORT_ASCENDING_BY_NAME;
            ClickSortHelper(e.Source as System.Windows.Controls.MenuItem);
        }

        private void ClickDescendByName(object sender, RoutedEventArgs e)
        {
            m_sortType = SortType.eSORT_DESCENDING_BY_NAME;
            ClickSortHelper(e.Source as System.Windows.Controls.MenuItem);
        }

        private void ClickNoSorting(object sender, RoutedEventArgs e)
        {
            m_sortType = SortType.eSORT_NO_SORTING;
            // No Sorting only moves the check mark; the list keeps its current order.
            SortByMenuHandling(e.Source as System.Windows.Controls.MenuItem);
        }

        /// <summary>
        /// Exposes the order last chosen from the Sort List submenu, or set when the widget was
        /// reset.
        /// </summary>
        public SortType CurrentSortType
        {
            get
            {
                return m_sortType;
            }
        }

        /// <summary>
        /// Sorts, moves the check mark and then raises IdentifierChanged with the current
        /// identifier, so hosts see the selection after reordering.
        /// </summary>
        private void ClickSortHelper(System.Windows.Controls.MenuItem item)
        {
            SortByIdentHandling();
            SortByMenuHandling(item);

            var ident = new List<string>();
            ident.Add(this.GetCurrentIdent());
            FireIdentifierChangedWrapper(ident);
        }

        private void SortByIdentHandling()
        {
            // An empty list or no-sorting mode leaves the list as it is.
            if (m_sortType == SortType.eSORT_NO_SORTING || m_itemOrganizer.GetCount() == 0)
            {
                return;
            }

            // The second argument counts the pseudo-entries present: 1 for ALL_SELECTED_PORTFOLIOS
            // when shown plus 1 for ALL_COMPANIES when enabled, giving 0, 1 or 2.
            m_itemOrganizer.Sort(m_sortType, Convert.ToInt32(m_hasALL_SELECTED_PORTS && ALL_SELECTED_PORTS_SHOWN) + Convert.ToInt32(m_hasALL_COMPANIES));
            var currentIdent = m_itemOrganizer.GetSelectedItemSymbol();
            SetEditBoxText(currentIdent);

            if (m_bFireSortMode)
            {
                FireIdentifierChangedWrapper(GetAllIdents());
            }
        }

        private void SortByMenuHandling(System.Windows.Controls.MenuItem item)
        {
            // The item must sit inside a parent MenuItem. Every sibling MenuItem is unchecked and
            // the chosen one checked, so only one sort entry shows a check mark.
            foreach (var sortMenu in (item.Parent as System.Windows.Controls.MenuItem).Items)
            {
                if (sortMenu is System.Windows.Controls.MenuItem)
                {
                    (sortMenu as System.Windows.Controls.MenuItem).IsChecked = false;
                }
            }
            item.IsChecked = true;
        }

        #endregion

        #region BenchmarkMenuHandlers

        private void OnMenuItemSelection(object sender, BenchmarkMenu.OnMenuItemSelectionEvent e)
        {
            OnMenuItemSelectionImpl(e.selection);
        }

        private void OnMenuItemSelectionImpl(Dictionary<string, List<string>> mapMenuItemToResults)
        {
            // ID_BENCHMARK_LOOKUP marks results from the benchmark lookup. With IL3 the list is
            // replaced rather than extended, so it is cleared first.
            bool fromBenchmarkLookup = mapMenuItemToResults.ContainsKey("ID_BENCHMARK_LOOKUP");
            bool fromBenchmarkLookupStandalone =
                                fromBenchmarkLookup && "IL3" == m_AppModelILTypeFlag;
            if (fromBenchmarkLookupStandalone)
            {
                ClearWidget();
            }

            // Results from all selected menu items are merged in key order, skipping empty ones.
            var combinedIdents = new List<string>();
            foreach (string key in mapMenuItemToResults.Keys)
            {
                if (mapMenuItemToResults[key].Count > 0)
                {
                    combinedIdents.AddRange(mapMenuItemToResults[key]);
                }
            }

            // The postProcess runs after the add (on the UI thread in async mode) and decides what
            // follows. Lookup results update the menu's selections, and every branch but the
            // standalone-empty one raises IdentifierChanged.
            System.Action<List<string>> postProcess;
            if (fromBenchmarkLookupStandalone && m_itemOrganizer.GetCount() <= 0)
            {
                postProcess = (vectIdents) =>
                {
                    m_benchmarkLookupMenu.UpdateMenuSelections(vectIdents);
                    ClearWidget();
                    FireClearedWidget();
                };
            }
            else if (fromBenchmarkLookup)
            {
                postProcess = (vectIdents) =>
                {
                    m_benchmarkLookupMenu.UpdateMenuSelections(vectIdents);
                    FireIdentifierChangedWrapper(vectIdents);
                };
            }
            else
            {
                postProcess = (vectIdents) =>
                {
                    FireIdentifierChangedWrapper(vectIdents);
                };
            }

            if (combinedIdents.Count > 0)
            {
                // Focus returns to the box only when the add succeeded and the widget is not
                // relative.
                if (AddIdentsImpl(combinedIdents, postProcess))
                {
                    if (!m_bRelativeWidget)
                    {
                        this.SetFocus(true);
                    }
                }
            }
        }

        private void OnMenuItemRemove(object sender, BenchmarkMenu.OnMenuItemRemoveEvent e)
        {
            var combinedIdents = e.selection;
            // Only comparison widgets remove identifiers when a menu item is deselected.
            if (!m_bComparisonWidget)
            {
                return;
            }

            if (RemoveIdents(combinedIdents))
            {
                if (m_itemOrganizer.GetCount() == 0)
                {
                    // An emptied list also clears the menu selections and raises ClearedWidget;
                    // otherwise the first remaining identifier is announced.
                    m_benchmarkLookupMenu.ClearMenuSelections();
                    FireClearedWidget();
                }
                else
                {
                    var firstIdent = new List<string>();
                    firstIdent.Add(m_itemOrganizer.GetFirstItem().Symbol);
                    FireIdentifierChangedWrapper(firstIdent);
                }
            }
        }

        /// <summary>
        /// Replaces each menu item's previous results with its new ones in place. Previous idents
        /// are blanked in a copy of the list, new ones are inserted at the earliest blank, and
        /// blanks are compacted. Example: [A,B,C,D] with previous [B,C] and new [X] becomes
        /// [A,"","",D], then [A,X,"","",D], then [A,X,D].
        /// </summary>
        private void OnMenuItemRecalc(object sender, BenchmarkMenu.OnMenuItemRecalcEvent e)
        {
            var menuItems = e.selection;

            // With an empty list, or a relative widget, there is nothing to splice into, so the
            // selection is applied fresh.
            if (m_itemOrganizer.GetCount() == 0 ||
                m_bRelativeWidget)
            {
                OnMenuItemSelectionImpl(menuItems);
                return;
            }

            var pOldSelectedItem = m_itemOrganizer.GetSelectedItem();
            var previousResults = new List<string>();
            m_itemOrganizer.GetAllIdents(out var vectCurrentIdents);

            var finalVect = vectCurrentIdents;
            int firstDelete = -1;
            var count = m_itemOrganizer.GetCount();
            var vectPreviousSelectionInput = new List<string>();
            foreach (string menuKey in menuItems.Keys)
            {
                m_benchmarkLookupMenu.GetPreviousMenuSelectionResults(menuKey, ref previousResults);
                // Previous results are converted to the input form so they compare equal to list
                // symbols.
                m_utils.ConvertInputIdents(previousResults, true, out vectPreviousSelectionInput);

                int item = vectPreviousSelectionInput.Count;
                for (int j = 0; j < item; j++)
                {
                    // Searches from the end and blanks one occurrence per previous identifier.
                    // firstDelete is lowered only when an earlier position is blanked.
                    for (int k = count - 1; k > -1; k--)
                    {
                        if (finalVect[k] == vectPreviousSelectionInput[j])
                        {
                            finalVect[k] = "";
                            if (firstDelete >= 0 && k >= firstDelete)
                            {
                                break;
                            }
                            firstDelete = k;
                            break;
                        }
                    }
                }

                if (menuItems[menuKey].Count > 0)
                {
                    if (firstDelete > -1)
                    {
                        // The new menu result is inserted at firstDelete, the earliest position
                        // blanked in the current list.
                        finalVect.InsertRange(firstDelete, menuItems[menuKey]);
                    }
                    else
                    {
                        finalVect.AddRange(menuItems[menuKey]);
                    }
                }

                var finalVectTemp = new List<string>();
                foreach (string val in finalVect)
                {
                    if (val.Length > 0)
                    {
                        finalVectTemp.Add(val);
                    }
                }
                finalVect = finalVectTemp;
                // count must follow the compacted list, because the next key's search indexes
                // finalVect up to count - 1.
                count = finalVect.Count;
            }

            // The list is rebuilt in full from finalVect; AddIdentsImpl gets no postProcess here,
            // so no IdentifierChanged comes from the add.
            this.ClearWidget();
            if (finalVect.Count > 0)
            {
                this.AddIdentsImpl(finalVect);
                if (null != pOldSelectedItem)
                {
                    pOldSelectedItem.IsChecked = true;
                }
            }
        }
        #endregion

        #region Input Ident Widget methods

        /// <summary>
        /// Shows the selected symbol and announces it unless it is empty or the widget is in
        /// no-select mode, then selects the box text so typing replaces it. Without an applied
        /// template the text selection is skipped.
        /// </summary>
        public void SelectionChanged()
        {
            var currentIdent = m_itemOrganizer.GetSelectedItemSymbol();
            SetEditBoxText(currentIdent);
            if (currentIdent != string.Empty && !m_bNoSelectMode)
            {
                FireIdentifierChangedWrapper(new List<string>(new string[] { currentIdent }));
            }
            var template = this.editBox.Widget.Template;
            if (template == null)
            {
                return;
            }
            var textBox = template.FindName("PART_EditableTextBox", this.editBox.Widget) as System.Windows.Controls.TextBox;
            if (textBox != null)
            {
                textBox.SelectAll();
            }
        }

        /// <summary>
        /// When Utils.GetInfo cannot build resolved info from the typeahead item, the display value
        /// goes through OnOk and is resolved by the API; otherwise the resolved info is inserted
        /// directly.
        /// </summary>
        private void OnActiveItemChanged(object sender, ActiveItemChangedEventArgs e)
        {
            if (e.NewItem != null)
            {
                IdInfo theResolvedIdent;
                if (Utils.GetInfo(e.NewItem, out theResolvedIdent, editBox.Widget.DataSetItemFormatter) == false)
                {
                    OnOk(theResolvedIdent.m_basicIdInfo.m_displayVal);
                }
                else
                {
                    OnOkTypeahead(theResolvedIdent);
                }
            }
            e.Handled = true;
        }

        private void OnOk(string identToAdd)
        {
            // An empty entry with ALL_COMPANIES enabled selects that pseudo-entry and announces
            // the whole list.
            if ((identToAdd == "" || identToAdd == "") && m_hasALL_COMPANIES)
            {
                m_itemOrganizer.GetSelectedItem().IsChecked = false;
                m_itemOrganizer.FindItemBySymbol("ALL_COMPANIES").IsChecked = true;

                var currentSelectIdent = m_itemOrganizer.GetSelectedItemSymbol();
                SetEditBoxText(currentSelectIdent);

                FireIdentifierChangedWrapper(this.GetAllIdents());
            }
            else
            {
                // No-lookup mode reports the typed text as it is, without resolving or adding it.
                if (m_bNoLookupMode)
                {
                    FireIdentifierChangedWrapper(new List<string>(new string[] { identToAdd }));
                }
                else
                {
                    // FireIdentifierChangedWrapper serves as postProcess, so the event carries
                    // resolved outputs; in async mode it fires only once the insert has run.
                    AddIdentsStr(identToAdd, new System.Action<List<string>>(FireIdentifierChangedWrapper));
                    
                    EditBoxSelectAll();
                }
            }
        }

        /// <summary>
        /// The typeahead already supplied resolved info, so resolution is skipped and the insert
        /// runs on the UI thread even in async mode. Because AddIdentsInsert checks RESOLVE_ASYNC
        /// itself, AddOpFinished is raised here too when that arg is TRUE.
        /// </summary>
        private void OnOkTypeahead(IdInfo info)
        {
            List<IdInfo> idInfoList = new List<IdInfo>() { info };
            List<string> postProcessIdents = new List<string>() { info.m_basicIdInfo.m_output };
            AddIdentsInsert(idInfoList, new System.Action<List<string>>(FireIdentifierChangedWrapper), postProcessIdents);
            EditBoxSelectAll();
        }

        public void SetEditBoxText(string text)
        {
            // In no-select mode the box can only be cleared.
            if (m_bNoSelectMode && text != "")
            {
                return;
            }

            // Before the typeahead has loaded, the text is kept and WidgetLoaded applies it.
            if (this.editBox.Widget.IsLoaded)
            {
                SetEditBoxTextHelper(text);
            }
            else
            {
                this.m_savedEditBoxText = text;
            }
        }

        private void SetEditBoxTextHelper(string text)
        {
            this.editBox.Widget.SetText(text);
        }

        private string GetEditBoxText()
        {
            // Depends on the typeahead template exposing a TextBox named PART_EditableTextBox; the
            // template must be applied before this is called.
            return ((((System.Windows.Controls.Control)(editBox.Widget)).Template.FindName("PART_EditableTextBox", editBox.Widget)) as System.Windows.Controls.TextBox).Text;
        }

        private void EditBoxSelectAll()
        {
            ((((System.Windows.Controls.Control)editBox.Widget).Template.FindName("PART_EditableTextBox", editBox.Widget)) as System.Windows.Controls.TextBox).SelectAll();
        }

        /// <summary>
        /// The constructor hooks this to the control's Loaded. Here it also hooks the typeahead's
        /// own Loaded, removing first so that the handler is attached only once. It then replays
        /// the saved text, both typeahead parameter sets and deferred focus; empty saved values are
        /// skipped.
        /// </summary>
        private void WidgetLoaded(object sender, RoutedEventArgs e)
        {
            this.editBox.Widget.Loaded -= WidgetLoaded;
            this.editBox.Widget.Loaded += WidgetLoaded;
            if (m_savedEditBoxText.Length > 0)
            {
                SetEditBoxTextHelper(m_savedEditBoxText);
                m_savedEditBoxText = "";
            }

            if (m_savedTypeaheadParams.Length > 0)
            {
                SetTypeaheadSearchParams(m_savedTypeaheadParams);
                m_savedTypeaheadParams = "";
            }

            if (m_savedTypeaheadAdditionalParams.Length > 0)
            {
                SetTypeaheadAdditionalParams(m_savedTypeaheadAdditionalParams);
                m_savedTypeaheadAdditionalParams = "";
            }

            if (this.m_deferredFocus)
            {
                this.SetFocus(this.m_deferHighlightedText);
            }
        }

        /// <summary>
        /// The same string is assigned to both SearchParams and ParamOutputOrder; empty values
        /// leave the current settings unchanged.
        /// </summary>
        private void SetTypeaheadSearchParams(string searchParams)
        {
            if (string.IsNullOrEmpty(searchParams))
            {
                return;
            }

            // Setting the paramemters is very expensive. Set the widget to read-only mode while this is going on
            // to improve the perceived speed. The widget will be re-enabled when the searchParams are finished
            // being set.
            try
            {
                this.editBox.Widget.IsEnabled = false;
                this.editBox.Widget.Search.SearchParams = searchParams;
                this.editBox.Widget.Search.ParamOutputOrder = searchParams;
            }
            finally
            {
                this.editBox.Widget.IsEnabled = true;
            }
        }

        public void SetTypeaheadAdditionalParams(string additionalParams)
        {
            if (string.IsNullOrEmpty(additionalParams))
            {
                return;
            }

            // Setting the paramemters is very expensive. Set the widget to read-only mode while this is going on
            // to improve the perceived speed. The widget will be re-enabled when the additionalParams are finished
            // being set.
            try
            {
                this.editBox.Widget.IsEnabled = false;
                // The finally block re-enables the box even when the assignment throws.
                editBox.Widget.Search.AdditionalParams = additionalParams;
            }
            finally
            {
                this.editBox.Widget.IsEnabled = true;
            }
        }
        #endregion


        /// <summary>
        /// Click handler for the Sort List parent entry, which does nothing by itself; its
        /// sub-items carry the actions.
        /// </summary>
        private void Noop(object sender, RoutedEventArgs e)
        {}

        private void ClickUseMultipleIds(object sender, RoutedEventArgs e)
        {
            var menuItem = e.Source as System.Windows.Controls.MenuItem;
            // Toggles the check mark and multiple-ID mode together. Since m_bReturnAllIdents is
            // already updated, turning the mode on makes the following event carry the whole list.
            // UseMultipleIdsChanged is raised after that event.
            bool originalState = menuItem.IsChecked;
            menuItem.IsChecked = !originalState;
            m_bReturnAllIdents = !originalState;
            var ident = new List<string>();
            ident.Add(this.GetCurrentIdent());
            FireIdentifierChangedWrapper(ident);
            FireUseMultipleIdsChanged(!originalState);
        }

        private void OnMouseWheelScroll(object sender, MouseWheelEventArgs e)
        {
            // Mouse wheel events are not *bubbled* through the parent control which can be a problem in
            // certain situations. In this example, we want the parent itemsControl to handle it.
            if (sender is ListBox && !e.Handled)
            { 
                // Marking the original event handled stops the ListBox from scrolling itself; an
                // equivalent event is raised on the parent so the outer container scrolls instead.
                e.Handled = true;
                var eventArg = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta);
                eventArg.RoutedEvent = UIElement.MouseWheelEvent;
                eventArg.Source = sender;
                var parent = ((Control)sender).Parent as UIElement;
                parent.RaiseEvent(eventArg);
            }
        }

        /// <summary>
        /// Up and Down move the selection through the first category group and wrap around. They
        /// act when the open drop-down has focus, or when the edit box has focus with its own
        /// typeahead list closed. Example: with 3 items, Down from 2 gives 0 and Up from 0 gives 2.
        /// With no selection (-1), Down gives 0 and Up gives the last item.
        /// </summary>
        private void dialogButton_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            bool changeSelection = false;
            int count = m_itemOrganizer.GetCount();
            if(count == 0)
            {
                return;
            }
            int selected = m_itemOrganizer.Items[0].Items.IndexOf(m_itemOrganizer.GetSelectedItem());

            try
            {
                if ((this.dialogButton.IsOpen && this.dialogButton.IsKeyboardFocusWithin) ||
                    (this.editBox.IsKeyboardFocusWithin))
                {
                    if ((e.Key == System.Windows.Input.Key.Up || e.Key == System.Windows.Input.Key.Down) &&
                            !(editBox.Widget as System.Windows.Controls.ComboBox).IsDropDownOpen)
                    {
                        changeSelection = true;
                        // Keeps the drop-down open for the IdentifierChanged raised by the new
                        // selection.
                        m_closeDialog = false;
                        e.Handled = true;
                        if (e.Key == System.Windows.Input.Key.Down)
                        {
                            if (selected < count - 1)
                            {
                                selected++;
                            }
                            else
                            {
                                selected = 0;
                            }
                        }
                        else
                        {
                            if (selected > 0)
                            {
                                selected--;
                            }
                            else
                            {
                                selected = count - 1;
                            }
                        }
                    }
                }
            }
            finally
            {
                // The change is applied in finally, by checking the new item. Scrolling is queued
                // at Background priority so it runs after the list has updated its layout.
                if (changeSelection && count > 0)
                {
                    m_itemOrganizer.Items[0].Items[selected].IsChecked = true;
                    Action scroll = () =>
                    {
                        this.itemsListBox.ScrollIntoView(this.itemsListBox.Items[selected]);
                    };
                    this.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, scroll);
                }
            }
        }

        public void SetOfficeWindowCallback(GetHwnd callback)
        {
            // Stored for the IL4 lookup path, which asks it for the owner window each time a
            // dialog launches.
            m_officeWindowCallback = callback;
        }

        #region Auxiliary Properties and Dependent Helper Methods

        public IdentifierLookupDlg LookupDialog
        {
            // The dialog from the most recent lookup, so its state after a run can be read; null
            // before the first launch.
            get { return m_identLookupDialog; }
        }

        private bool UseBenchmarkMenu
        {
            // Relative and comparison widgets show the benchmark menu instead of launching the
            // lookup from the dialog button.
            get { return m_bComparisonWidget || m_bRelativeWidget; }
        }


        private bool UseIdentifierLookupButton
        {
            get { return !UseBenchmarkMenu; }
        }

        /// <summary>
        /// Depth-first search that checks each child before descending into it, and returns the
        /// first descendant of type T or null.
        /// </summary>
        private static T FindVisualChild<T>(System.Windows.DependencyObject depObj) where T : System.Windows.DependencyObject
        {
            if (depObj != null)
            {
                for (int i = 0; i < System.Windows.Media.VisualTreeHelper.GetChildrenCount(depObj); i++)
                {
                    System.Windows.DependencyObject child = System.Windows.Media.VisualTreeHelper.GetChild(depObj, i);
                    if (child != null && child is T)
                    {
                        return (T)child;
                    }

                    T childItem = FindVisualChild<T>(child);
                    if (childItem != null)
                        return childItem;
                }
            }
            return null;
        }

        /// <summary>
        /// Depth-first search for the ListBoxItem whose DataContext is the same Item instance
        /// (reference equality), or null.
        /// </summary>
        private static ListBoxItem FindCheckedListBoxItem(System.Windows.DependencyObject depObj, Item item)
        {
            if (depObj != null)
            {
                for (int i = 0; i < System.Windows.Media.VisualTreeHelper.GetChildrenCount(depObj); i++)
                {
                    System.Windows.DependencyObject child = System.Windows.Media.VisualTreeHelper.GetChild(depObj, i);
                    if (child != null && child is ListBoxItem && (child as ListBoxItem).DataContext == item)
                    {
                        return (ListBoxItem)child;
                    }

                    ListBoxItem childItem = FindCheckedListBoxItem(child, item);
                    if (childItem != null)
                        return childItem;
                }
            }
            return null;
        }

        #endregion

        private void dialogButton_Closed(object sender, RoutedEventArgs e)
        {
            // Focus goes back to the edit box when the drop-down closes, so typing can continue.
            this.editBox.Focus();
        }

        private void dialogButton_Opened(object sender, RoutedEventArgs e)
        {
            // Scrolls the open list to the selected item, checking that its index in the first
            // category group is valid for the ListBox.
            if(m_itemOrganizer.GetCount() > 0 && m_itemOrganizer.GetSelectedItem() != null)
            {
                var index = m_itemOrganizer.Items[0].Items.IndexOf(m_itemOrganizer.GetSelectedItem());
                if (index >= 0 && index < this.itemsListBox.Items.Count)
                {
                    this.itemsListBox.ScrollIntoView(this.itemsListBox.Items[index]);
                }
            }
        }

        protected override void OnGotFocus(RoutedEventArgs e)
        {
            base.OnGotFocus(e);
            // Only focus given to the control itself, not to a child, is passed on to the edit
            // box, and it arrives with the text cleared and every item unchecked.
            if (e.OriginalSource == this)
            {
                SetFocus(false);
            }
        }

        /// <summary>
        /// Copies the ListBox selection onto the items' IsChecked values, the flag the organizer
        /// uses to track the selection.
        /// </summary>
        private void itemsListBox_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            if (e.RemovedItems.Count != 0)
            {
                foreach (var item in e.RemovedItems)
                {
                    (item as Item).IsChecked = false;
                }
            }

            if (e.AddedItems.Count != 0)
            {
                foreach (var item in e.AddedItems)
                {
                    (item as Item).IsChecked = true;
                }
            }
        }
    }
}
