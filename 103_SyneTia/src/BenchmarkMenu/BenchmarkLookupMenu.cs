/*
 * Manages the selection state of a benchmark menu that is backed by a WPF MenuItem collection, and
 * raises events to subscribers. Callers run Init (or UpdateBenchmarkMenu /
 * RecalculateMenuSelections, which call it first). Init reads widget arguments every time, but
 * runs its one-time setup only until it succeeds. Selected menu tags live in
 * m_setCurrMenuSelections, and each tag can map to its current and previous result lists. The
 * selection methods keep those tags and the checked state of the matching menu items in step. The
 * private Fire methods do nothing when no handler is attached.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using BelreVo.Interop.LorraNexAPI;

namespace SyneTia.BenchmarkMenu
{
    /// <summary>
    ///  Class to manage Benchmark Menu for Index Benchmark Lookup
    /// </summary>
    partial class BenchmarkLookupMenu
    {
        private BenchmarkMenuParams m_bmarkMenuParams;
        private bool m_isInitialized;
        /// <summary>
        /// Selected menu tags. SetMenuSelections may replace this with the caller's own list
        /// object, and GetMenuSelections hands this same object out, so the two sides share it.
        /// </summary>
        private List<String> m_setCurrMenuSelections = new List<string>();
        /// <summary>
        /// Results keyed by menu tag. SetMenuSelections replaces this with a new dictionary holding
        /// only the tags it was given.
        /// </summary>
        private Dictionary<String, List<String>> m_mapMenuItemToCurrResults = new Dictionary<string, List<string>>();
        private Dictionary<String, List<String>> m_mapMenuItemToPrevResults = new Dictionary<string, List<string>>();
        /// <summary>
        /// Two-level lookup from menu tag to current identifier to benchmark results. GetMenuIdents
        /// reads it using m_sCurrIdent.
        /// </summary>
        private Dictionary<string, Dictionary<string, List<string>>> m_mapMenuItemsToAppIdToResults = new Dictionary<string, Dictionary<string, List<string>>>();
        private String m_sCurrIdent;
        private String m_sRET, m_sCCY, m_sPriceDB;

        private Dictionary<string, string> m_mapBMCode = new Dictionary<string, string>();
        private Dictionary<string, string> m_mapLMICode = new Dictionary<string, string>();

        private Boolean
                                m_bAggAccess,
                                m_bEarningsEstimatesEnabled,
                                m_bEstimateAccess,
                                m_bFTAWAccess,
                                m_bFTGAllCapAccess,
                                m_bFTGSmallCapAccess,
                                m_bFTSEEuropeanAccess,
                                m_bFTSEEurFEMAccess,
                                m_bFTSEEurFE2Access,
                                m_bFTSEJSEAccess,
                                m_bFTSEXinhuaAccess,
                                m_bFTSPAccess,
                                m_bFTUK1Access,
                                m_bFTUK2Access,
                                m_bMSCIGrpAccess,
                                m_bMSCIACGrpAccess,
                                m_bMSCIEafeAccess,
                                m_bMSCIAccess,
                                m_bMSCICtryAccess,
                                m_bMSCIUSAccess,
                                m_bMSCIUSCapAccess,
                                m_bPDSWriteAccess,
                                m_bReutersGlobalAccess,
                                m_bRUSSAccess,
                                m_bRUSSMicroAccess,
                                m_bRussellNomuraAccess,
                                m_bSTOXXAccess,
                                m_bSPASXAccess,
                                m_bAccMuni,
                                m_bAccMuniBarclays,
                                m_bAccCpSv,
                                m_bAccCpSvRatings,
                                m_bAccCpSvBarclays,
                                m_bAccCpSvBofA,
                                m_bAccCpSvCiti,
                                m_bAccCpSvJPM,
                                m_bAccCpSvIBOXX,
                                m_bCompsPeersAccess;

        private BelreVo.Interop.LorraNexAPI.ILorraNexAPI m_api;
        private IDWidgetWPFControl m_control;
        private Utils m_utils;
        private ObservableCollection<MenuItem> m_menu;

        public event OnMenuItemSelectionHandler OnMenuItemSelection;
        public event OnMenuItemRecalcHandler OnMenuItemRecalc;
        public event OnMenuItemRemoveHandler OnMenuItemRemove;

        public event EventHandler OnUBLookupEquity;
        public event EventHandler OnUBLookupDebt;
        public event EventHandler OnUBCreateCompositeEquity;
        public event EventHandler OnUBCreateCompositeDebt;

        /// <summary>
        /// Constructor
        /// </summary>
        public BenchmarkLookupMenu(Utils utils, BelreVo.Interop.LorraNexAPI.ILorraNexAPI api, IDWidgetWPFControl control, ObservableCollection<MenuItem> menu)
        {
            // The field initializers have already created the collections, and the lines below
            // create them again before ResetMenu applies the default identifier, return, currency
            // and price database values.
            m_utils = utils;
            m_api = api;
            m_control = control;
            m_isInitialized = false;

            m_menu = menu;

            m_bAggAccess = m_bEarningsEstimatesEnabled = m_bEstimateAccess = m_bFTAWAccess = 
                m_bFTGAllCapAccess = m_bFTGSmallCapAccess =
                m_bFTSEEuropeanAccess = m_bFTSEEurFEMAccess = m_bFTSEEurFE2Access = m_bFTSEJSEAccess = 
                m_bFTSEXinhuaAccess = m_bFTSPAccess = m_bFTUK1Access = m_bFTUK2Access =
                m_bMSCIGrpAccess = m_bMSCIEafeAccess = m_bMSCIAccess = m_bMSCICtryAccess = 
                m_bMSCIUSAccess = m_bMSCIUSCapAccess =
                m_bPDSWriteAccess = m_bReutersGlobalAccess = m_bRUSSAccess = m_bRUSSMicroAccess = 
                m_bRussellNomuraAccess = m_bSTOXXAccess = false;

            m_mapMenuItemToCurrResults = new Dictionary<string, List<string>>();
            m_mapMenuItemToPrevResults = new Dictionary<string, List<string>>();
            m_setCurrMenuSelections = new List<string>();
            m_bmarkMenuParams = new BenchmarkMenuParams();
            ResetMenu();
        }

        /// <summary>
        /// Init our menu with Args
        /// </summary>
        public bool Init(BenchmarkMenuParams bmarkMenuParams)
        {
            // Updates params
            UpdateBenchmarkMenuParams(bmarkMenuParams);

            // Day 0 initialization only (and/or until Args is invalidated)
            if (!m_isInitialized)
            {
                // If setup fails, m_isInitialized stays false, so the next Init call tries the
                // whole block again. The parameters have already been updated by that point.
                if (!SetupCACCESS()) // only need to do this one time; menu is reset OTF
                {
                    return false;
                }
                SetupBenchmarkCodeMaps();
                // Only the first successful Init reaches these calls. Later calls only refresh the
                // parameters through UpdateBenchmarkMenuParams.
                ResetDefaultMenuItem();
                m_isInitialized = true;
            }

            return true;
        }

        public BenchmarkMenuParams GetBenchmarkMenuParams()
        {
            return m_bmarkMenuParams;
        }

        public void UpdateBenchmarkMenuParams(BenchmarkMenuParams bmarkMenuParams)
        {
            // Takes the passed object itself, so later SetInitialSelection and SetMultiSelect
            // calls change the caller's instance as well.
            m_bmarkMenuParams = bmarkMenuParams;
            Boolean bMulti = false, bRelative = false;

            // Query widget container for Args and read following keys into API
            foreach (var args in m_bmarkMenuParams.m_mapArgs)
            {
                // This check is separate from the else-if chain below, so a WIDGET_TYPE entry is
                // tested only here. If that key appears twice, the last entry wins.
                if ("WIDGET_TYPE" == args.Key)
                {
                    // At most one of the two flags can be true. Any other widget type leaves both
                    // false.
                    bMulti = "WIDGET_TYPE_COMPARISON" == args.Value;
                    bRelative = "WIDGET_TYPE_RELATIVE" == args.Value;
                }
                if ("APP_CURR_IDENT" == args.Key)
                {
                    // Values missing from the arguments keep whatever they held before: the
                    // ResetMenu defaults, or values from an earlier call.
                    m_sCurrIdent = args.Value;
                }
                else if ("APP_PRICE_DB" == args.Key)
                {
                    m_sPriceDB = args.Value;                 
                }
                else if ("APP_RETURN_VAL" == args.Key)
                {
                    m_sRET = args.Value;
                }
                else if ("APP_CURRENCY_VAL" == args.Key)
                {
                    m_sCCY = args.Value;
                }
            }

            // Pre-select benchmark menu item
            if (bRelative)
            {
                // Need to know menu type: fixed income or equity?
                String sBmarkMenuType = "";
                // Example: BMARK_MENU_TYPE set to "BMARK_MENU_FIXED_INCOME" selects
                // ID_FI_MENU_TREASURY first. Any other value, or no key at all, selects
                // ID_USE_LOCAL_INDEX.
                if (m_bmarkMenuParams.m_mapArgs.TryGetValue("BMARK_MENU_TYPE", out sBmarkMenuType))
                {
                    m_bmarkMenuParams.SetInitialSelection(("BMARK_MENU_FIXED_INCOME" == sBmarkMenuType) ? "ID_FI_MENU_TREASURY" : "ID_USE_LOCAL_INDEX");
                }
                else
                {
                    m_bmarkMenuParams.SetInitialSelection(("ID_USE_LOCAL_INDEX"));
                }
            }

            // Set multi-select
            if (bMulti)
            {
                // Comparison menu is a multi-select
                m_bmarkMenuParams.SetMultiSelect(true);
            }
        }

        /// <summary>
        /// Get menu identifiers
        /// </summary>
        public void GetMenuIdents(ref List<String> vectMenuIdents)
        {
            // Appends to the caller's list without clearing it first. Tags with no entry for the
            // current identifier add nothing, and the result stays empty while m_sCurrIdent is "".
            foreach(String sMenuItem in m_setCurrMenuSelections)
            {
                Dictionary<String, List<String>> mapAppIdToResults;

                // filter out benchmark lookup
                if (sMenuItem != "ID_BENCHMARK_LOOKUP")
                {
                    List<String> vectBmarkResults;
                    if 
                    (
                        m_sCurrIdent.Length > 0 &&
                        m_mapMenuItemsToAppIdToResults.TryGetValue(sMenuItem, out mapAppIdToResults) && 
                        mapAppIdToResults.TryGetValue(m_sCurrIdent, out vectBmarkResults)
                    )
                    {
                        vectMenuIdents.AddRange(vectBmarkResults);
                    }
                }
            }
        }

        /// <summary>
        /// Get current results
        /// </summary>
        public bool GetCurrentMenuSelectionResults(String menuSelection, ref List<String> vectResults)
        {
            // The true/false flag chooses the current or the previous results map inside
            // GetMenuSelectionResultsImpl.
            return GetMenuSelectionResultsImpl(true, menuSelection, ref vectResults);
        }

        /// <summary>
        /// Get previous results
        /// </summary>
        public bool GetPreviousMenuSelectionResults(String menuSelection, ref List<String> vectResults)
        {
            return GetMenuSelectionResultsImpl(false, menuSelection, ref vectResults);
        }

        /// <summary>
        /// Get menu selections
        /// </summary>
        public void GetMenuSelections(ref List<String> setSelections)
        {
            // Hands back the live internal list rather than a copy. If that list is later passed
            // to SetMenuSelections, ClearMenuSelections empties it before the filtering loop reads
            // it.
            setSelections = m_setCurrMenuSelections;
        }

        /// <summary>
        /// Set Menu Selections
        /// </summary>
        public void SetMenuSelections(List<String> setSelections)
        {
            // reset menu and default item
            ClearMenuSelections();
            // The menu is cleared and the default item reset before any new tags are applied. As a
            // result, a rejected multi-item request leaves only what these calls leave behind.
            ResetDefaultMenuItem();

            // Reset current and current previous results to only those for the provided menu item keys
            Dictionary<String, List<String>> mapMenuItemToPrevResults = new Dictionary<string, List<string>>();
            Dictionary<String, List<String>> mapMenuItemToCurrResults = new Dictionary<string, List<string>>();
            // Keeps only the result entries whose tags were passed in. Tags with no stored results
            // are skipped, so neither map gains empty entries.
            foreach (String sMenuSelection in setSelections)
            {
                if (m_mapMenuItemToCurrResults.ContainsKey(sMenuSelection))
                {
                    mapMenuItemToCurrResults[sMenuSelection] = m_mapMenuItemToCurrResults[sMenuSelection];
                }
                if (m_mapMenuItemToPrevResults.ContainsKey(sMenuSelection))
                {
                    mapMenuItemToPrevResults[sMenuSelection] = m_mapMenuItemToPrevResults[sMenuSelection];
                }
            }
            m_mapMenuItemToCurrResults = mapMenuItemToCurrResults;
            m_mapMenuItemToPrevResults = mapMenuItemToPrevResults;

            // Example: in single-select mode, a list of three tags still trims the result maps,
            // but the selection list is not replaced. One tag, or any count in multi-select mode,
            // replaces it.
            if (setSelections.Count <= 1 || m_bmarkMenuParams.m_bMultiSelect)
            {
                // overwrite current selections
                m_setCurrMenuSelections.Clear();
                // Stores the caller's list object itself, so later changes the caller makes to
                // that list show up here.
                m_setCurrMenuSelections = setSelections;
            }
        }

        /// <summary>
        /// Update Menu (selections) from external source
        /// </summary>
        public void UpdateMenuSelections(List<String> selections)
        {
            // Loops over a copy, because ClearMenuSelection removes items from
            // m_setCurrMenuSelections. Removing from the list being enumerated would throw.
            // Selections with no entry in the current results map are always kept.
            foreach (String selection in m_setCurrMenuSelections.ToList())
            {
                if (m_mapMenuItemToCurrResults.ContainsKey(selection))
                {             
                    // clear PAEE results and selection if there are no results or for those menu selections that are NOT currently selected in, 
                    // but DID have results from the last run
                    if (m_mapMenuItemToCurrResults[selection].Count == 0 ||
                        !selections.Contains(m_mapMenuItemToCurrResults[selection][0]))
                    {
                        ClearMenuSelection(selection);
                    }
                }
            }
        }

        /// <summary>
        /// Update Benchmark Menu
        /// </summary>
        public bool UpdateBenchmarkMenu(BenchmarkMenuParams bmarkMenuParams)
        {
            // If initialization fails, the existing menu items are left untouched.
            if (!Init(bmarkMenuParams))
            {
                return false;
            }

            // The collection is emptied before BuildMenu repopulates it, so each update rebuilds
            // the menu from scratch.
            m_menu.Clear();
            BuildMenu();

            return true;
        }

        /// <summary>
        /// Recalculate Menu Selections
        /// </summary>
        public void RecalculateMenuSelections(BenchmarkMenuParams bmarkMenuParams, bool resetDefaultItem = true)
        {
            if (!Init(bmarkMenuParams))
            {
                return;
            }

            // Passing false keeps the current default item, so only the recalculation itself runs.
            if (resetDefaultItem)
            {
                ResetDefaultMenuItem();
            }
            RecalculateMenuSelectionsImpl();
        }

        /// <summary>
        /// Sets up current identifier and default menu item
        /// </summary>
        public void ResetMenu()
        {
            // An empty identifier makes GetMenuIdents return nothing until APP_CURR_IDENT is
            // supplied. These assignments do not reset m_isInitialized, so Init's one-time setup
            // does not run again.
            m_sCurrIdent = "";
            m_sRET = "RETURN";
            m_sCCY = "LOCAL";
            m_sPriceDB = "1";

            // Unchecks the menu items before the result maps are emptied.
            ClearMenuSelections();

            m_mapMenuItemToCurrResults.Clear();
            m_mapMenuItemToPrevResults.Clear();
        }

        /// <summary>
        /// Clears all menu selections, deselects from menu item in menu collection in the menu vector
        /// </summary>
        public void ClearMenuSelections()
        {
            foreach (String setItem in m_setCurrMenuSelections)
            {
                // A tag with no matching item in m_menu gives null. The conditional below treats
                // that as unchecked instead of dereferencing it.
                MenuItem shrsMenuItem = FindMenuItemByTag(m_menu, setItem);
                if (shrsMenuItem != null ? shrsMenuItem.IsChecked : false)
                {
                    shrsMenuItem.IsChecked = false;
                }
            }
            m_setCurrMenuSelections.Clear();
        }

        /// <summary>
        /// Clears a specific menu selection. Removes it from the menu and selection vector and un-checks from menu
        /// </summary>
        public void ClearMenuSelection(String menuSel)
        {
            // When the selection list is empty, nothing happens, and the menu item stays checked.
            // Otherwise the item is unchecked even if the tag is not in the list, and Remove then
            // just returns false.
            if (m_setCurrMenuSelections.Count > 0)
            {
                MenuItem shrsMenuItem = FindMenuItemByTag(m_menu, menuSel);
                if (shrsMenuItem != null ? shrsMenuItem.IsChecked : false)
                {
                    shrsMenuItem.IsChecked = false;
                }
                // Removes only the first occurrence, so a tag listed twice stays selected once.
                m_setCurrMenuSelections.Remove(menuSel);
            }
        }

        private void FireOnMenuItemSelection(Dictionary<String, List<String>> selections)
        {
            // With no subscribers the method returns quietly instead of invoking a null delegate.
            // Every other Fire method below follows the same pattern.
            if (OnMenuItemSelection == null)
                return;

            OnMenuItemSelectionEvent args = new OnMenuItemSelectionEvent(selections);
            this.OnMenuItemSelection(this, args);
        }

        private void FireOnMenuItemRecalc(Dictionary<String, List<String>> selections)
        {
            if (OnMenuItemRecalc == null)
                return;

            OnMenuItemRecalcEvent args = new OnMenuItemRecalcEvent(selections);
            this.OnMenuItemRecalc(this, args);
        }

        /// <summary>
        /// Unlike the selection and recalc events, removal passes a plain list of tags rather than
        /// a map from tag to results.
        /// </summary>
        private void FireOnMenuItemRemove(List<String> selections)
        {
            if (OnMenuItemRemove == null)
                return;

            OnMenuItemRemoveEvent args = new OnMenuItemRemoveEvent(selections);
            this.OnMenuItemRemove(this, args);
        }

        /// <summary>
        /// The four lookup and composite events carry no data: each handler receives this menu as
        /// sender and an empty EventArgs.
        /// </summary>
        private void FireOnUBLookupEquity()
        {
            if (OnUBLookupEquity == null)
                return;

            EventArgs args = new EventArgs();
            OnUBLookupEquity(this, args);
        }

        private void FireOnUBLookupDebt()
        {
            if (OnUBLookupDebt == null)
                return;

            EventArgs args = new EventArgs();
            OnUBLookupDebt(this, args);
        }

        private void FireOnUBCreateCompositeEquity()
        {
            if (OnUBCreateCompositeEquity == null)
                return;

            EventArgs args = new EventArgs();
            OnUBCreateCompositeEquity(this, args);
        }

        private void FireOnUBCreateCompositeDebt()
        {
            if (OnUBCreateCompositeDebt == null)
                return;

            EventArgs args = new EventArgs();
            OnUBCreateCompositeDebt(this, args);
        }
    }
}
