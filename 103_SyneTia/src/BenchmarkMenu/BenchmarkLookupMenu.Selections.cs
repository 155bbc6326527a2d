/*
 * Turns a clicked benchmark menu tag into a list of identifier strings and reports it through the
 * Fire… events. HandleMenuSelection receives each click through the handlers made by
 * CreateEventHandler. It then launches the identifier lookup, hands off to one of four
 * universal-benchmark events, toggles off an existing multi-select entry, or calls
 * CalculateMenuSelection. That method gets results from a literal code, a formula evaluated
 * against m_sCurrIdent, or the per-item cache. It then moves the old current list into the
 * previous map, stores the new one in both the current map and the cache, and marks the item
 * selected and checked. BuildMenu rebuilds the menu and re-checks every item in
 * m_setCurrMenuSelections.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using BelreVo.Interop.OnlineComponentsAPI;
using BelreVo.Platform.Dialogs;

namespace SyneTia.BenchmarkMenu
{
	// Implements pollable and event-driven menu.
	internal partial class BenchmarkLookupMenu
	{
		// ID Lookup handling
		private void OnIDLookup()
		{
			// OnIDLookupComplete is passed as the callback that receives the lookup's result list.
			m_control.LaunchIdentifierLookup(
				new Action<List<string>>(this.OnIDLookupComplete),
				m_bmarkMenuParams.m_launchParams);
		}

		private void OnIDLookupComplete(List<string> results)
		{
			// A second entry equal to "_CANCEL" ends the lookup with no cache update and no event;
			// a list of one entry never counts as cancelled.
			if (results.Count > 1 && results[1] == "_CANCEL") return;

			// The results come from the lookup dialog's ListResults, filtered, and not from the
			// list passed in; that list is only used for the cancel check.
			List<string> vectResults = Utils.GetFilteredResults(m_control.LookupDialog.ListResults);

			// insert results and notify IDWidget
			if (m_sCurrIdent.Length > 0)
			{
				if (!m_mapMenuItemsToAppIdToResults.ContainsKey("ID_BENCHMARK_LOOKUP"))
					m_mapMenuItemsToAppIdToResults.Add("ID_BENCHMARK_LOOKUP", new Dictionary<string, List<string>>());

				// save results to cache
				m_mapMenuItemsToAppIdToResults["ID_BENCHMARK_LOOKUP"][m_sCurrIdent] = vectResults;
			}
			// The lookup result is fired as a single-entry map keyed by "ID_BENCHMARK_LOOKUP", the
			// same shape HandleMenuSelection uses for computed items.
			Dictionary<string, List<string>> menuSelMap = new Dictionary<string, List<string>>();
			menuSelMap["ID_BENCHMARK_LOOKUP"] = vectResults;
			FireOnMenuItemSelection(menuSelMap);
		}

		/// <summary>
		/// Fills vectResults for one menu tag and records it as a current selection. The list is
		/// appended to, not replaced, so callers pass a fresh empty list. The method always returns
		/// true; an item with no result is still selected, with an empty list.
		/// </summary>
		private bool CalculateMenuSelection(string selection, ref List<string> vectResults)
		{
			// Check if identifier cache has results for this menu item
			if (m_sCurrIdent.Length == 0)
			{
				Dictionary<string, List<string>> mapItemToIdToResults;
				List<string> vectAppId;
				List<string> vectPrevAppId;

				// On a cache hit the method returns before the switch, so no formula is evaluated.
				// The cached list becomes the current results, and the item is still added to the
				// selection set and checked as on a normal path.
				if (m_mapMenuItemsToAppIdToResults.TryGetValue(selection, out mapItemToIdToResults) &&
					mapItemToIdToResults.TryGetValue(m_sCurrIdent, out vectAppId))
				{
					if (mapItemToIdToResults.TryGetValue(selection, out vectPrevAppId))
						m_mapMenuItemToPrevResults[selection] = vectPrevAppId;

					m_mapMenuItemToCurrResults[selection] = vectAppId;
					if (!m_setCurrMenuSelections.Contains(selection))
					{
						// In single-select mode ClearCurrMenuSelection runs before the new tag is
						// added; in multi-select mode tags accumulate in the set.
						if (!m_bmarkMenuParams.m_bMultiSelect)
							ClearCurrMenuSelection();

						m_setCurrMenuSelections.Add(selection);
					}

					MenuItem cachedItem = FindMenuItemByTag(m_menu, selection);
					if (cachedItem!=null) cachedItem.IsChecked = true;

					return true;
				}
			}

			// formula stays empty for the literal-code, local-index, predefined and composite
			// cases, which skips the GetBenchmark step after the switch.
			string formula = "";
			switch( selection)
			{
				///////////////////////////////////////////////////////////////
				// Menu Item handling
				///////////////////////////////////////////////////////////////
				case ("ID_USE_LOCAL_INDEX"):
					{
						string localIndex;
						// GetLocalIndex returns false only when m_sCurrIdent is empty, so without
						// an identifier this item yields no result.
						if (GetLocalIndex(m_sCurrIdent,  out localIndex))
							vectResults.Add(localIndex);
					}
					break;
					
				case ("ID_PREDEFINED_BENCHMARK"):
					GetPredefinedBmark(ref vectResults);
					break;

					// FTSE UK START
				case ("ID_FTSE_ALLSHARE"):
					// Each case from here to the end of the fixed-code run appends one literal
					// code and leaves formula empty; no evaluation takes place for these tags.
					vectResults.Add("180554");
					break;

				case ("ID_FTSE_350"):
					vectResults.Add("186801");
					break;

				case ("ID_FTSE_350_HY"):
					vectResults.Add("181134");
					break;
					
				case ("ID_FTSE_350_LY"):
					vectResults.Add("181135");
					break;

				case ("ID_FTSE_250"):
					vectResults.Add("186800");
					break;

				case ("ID_FTSE_100"):
					vectResults.Add("180555");
					break;

				case ("ID_FTSE_ALL_SMALL"):
					vectResults.Add("183858");
					break;

				case ("ID_FTSE_SMLL"):
					vectResults.Add("186838");
					break;

				case ("ID_FTSE_FLEDGLING"):
					vectResults.Add("181136");
					break;
					// FTSE UK END

					// RUSSELL US START
				case ("ID_RUSS_1000"):
					vectResults.Add("R.1000");
					break;

				case ("ID_RUSS_1000G"):
					vectResults.Add("R.1000G");
					break;
					
				case ("ID_RUSS_1000V"):
					vectResults.Add("R.1000V");
					break;

				case ("ID_RUSS_2000"):
					vectResults.Add("R.2000");
					break;

				case ("ID_RUSS_2000G"):
					vectResults.Add("R.2000G");
					break;

				case ("ID_RUSS_2000V"):
					vectResults.Add("R.2000V");
					break;

				case ("ID_RUSS_2500"):
					vectResults.Add("R.2500");
					break;

				case ("ID_RUSS_2500G"):
					vectResults.Add("R.2500G");
					break;

				case ("ID_RUSS_2500V"):
					vectResults.Add("R.2500V");
					break;

				case ("ID_RUSS_3000"):
					vectResults.Add("R.3000");
					break;

				case ("ID_RUSS_3000G"):
					vectResults.Add("R.3000G");
					break;

				case ("ID_RUSS_3000V"):
					vectResults.Add("R.3000V");
					break;

				case ("ID_RUSS_3000E"):
					vectResults.Add("R.3000E");
					break;

				case ("ID_RUSS_3000EG"):
					vectResults.Add("R.3000EG");
					break;

				case ("ID_RUSS_3000EV"):
					vectResults.Add("R.3000EV");
					break;

				case ("ID_RUSS_MID"):
					vectResults.Add("R.MID");
					break;

				case ("ID_RUSS_MIDG"):
					vectResults.Add("R.MIDG");
					break;

				case ("ID_RUSS_MIDV"):
					vectResults.Add("R.MIDV");
					break;

				case ("ID_RUSS_SMALL"):
					vectResults.Add("R.3XSP5");
					break;

				case ("ID_RUSS_SMALLG"):
					vectResults.Add("R.3XSP5G");
					break;

				case ("ID_RUSS_SMALLV"):
					vectResults.Add("R.3XSP5V");
					break;

				case ("ID_RUSS_MICRO"):
					vectResults.Add("R.MICRO");
					break;
					
				case ("ID_RUSS_MICROG"):
					vectResults.Add("R.MICROG");
					break;
					
				case ("ID_RUSS_MICROV"):
					vectResults.Add("R.MICROV");
					break;

				case ("ID_RUSS_T200"):
					vectResults.Add("R.T200");
					break;

				case ("ID_RUSS_T200G"):
					vectResults.Add("R.T200G");
					break;

				case ("ID_RUSS_T200V"):
					vectResults.Add("R.T200V");
					break;

				case ("ID_RUSS_T50"):
					vectResults.Add("R.T50");
					break;
					// RUSSELL US END

				case ("ID_ASX_200"):
					vectResults.Add("186745");
					break;
							
				case ("ID_ASX_300"):
					vectResults.Add("186748");
					break;

					// HSBC START
				case ("ID_HSBC_EUROPE_REG"):
				case ("ID_HSBC_EUROPE_GRP"):
				case ("ID_HSBC_EUROPE_SEC"):
				case ("ID_HSBC_COUNTRY"):
				case ("ID_HSBC_EUROLAND_REG"):
				case ("ID_HSBC_EUROLAND_GRP"):
				case ("ID_HSBC_EUROLAND_SEC"):
				case ("ID_HSBC_EUR_EX_UK_REG"):
				case ("ID_HSBC_EUR_EX_UK_GRP"):
				case ("ID_HSBC_EUR_EX_UK_SEC"):
					// This group reads a template from m_mapBMCode and fills in both placeholders.
					// For example, a template containing "varRET" and "varCCY" gets m_sRET and
					// m_sCCY in their places before evaluation.
					formula = m_mapBMCode[selection];
					if (formula.Contains("varRET"))
						formula = formula.Replace("varRET", m_sRET);

					if (formula.Contains("varCCY"))
						formula = formula.Replace("varCCY", m_sCCY);
						
					break;
					// HSBC END

				case ("ID_STOXX_EUROPE_TMI_REG"):
				case ("ID_STOXX_EUROPE_TMI_SEC"):
				case ("ID_STOXX_EUROPE_TMI_IND"):
				case ("ID_STOXX_EUROPE_600_REG"):
				case ("ID_STOXX_EUROPE_600_IND"):
				case ("ID_STOXX_NOR_TMI_SUPSEC"):
				case ("ID_STOXX_NOR_TMI_REG"):
				case ("ID_STOXX_NOR_TMI_IND"):
				case ("ID_STOXX_EURO_TMI_REG"):
				case ("ID_STOXX_EURO_600_REG"):
				case ("ID_STOXX_EURO_TMI_SEC"):
				case ("ID_STOXX_EURO_TMI_IND"):
				case ("ID_STOXX_EURO_600_IND"):
				case ("ID_STOXX_EUROPE_TMI_SUPSEC"):
				case ("ID_STOXX_EUROPE_600_SUPSEC"):
				case ("ID_STOXX_EURO_TMI_SUPSEC"):
				case ("ID_STOXX_EURO_600_SUPSEC"):
				case ("ID_STOXX_EUROPE_XUK_TMI_REG"):
				case ("ID_STOXX_EUROPE_XUK_600_REG"):
				case ("ID_STOXX_EUROPE_XUK_TMI_SUPSEC"):
				case ("ID_STOXX_EUROPE_XUK_600_SUPSEC"):
					// This group fills in only the "varRET" placeholder; any "varCCY" in these
					// templates is passed on unchanged.
					formula = m_mapBMCode[selection];
					if (formula.Contains("varRET"))
						formula = formula.Replace("varRET", m_sRET);
					break;

				///////////////////////////////////////////////////////////////
				// Comps & Peers
				///////////////////////////////////////////////////////////////
				case ("ID_CP_ADD_CMPNY_PARTNERS"):
				case ("ID_CP_ADD_CMPNY_CUSTOMERS"):
				case ("ID_CP_ADD_CMPNY_SUPPLIERS"):
					// A formula is built only when an identifier is set and m_bCompsPeersAccess is
					// true; otherwise formula stays empty and the item gets no result. For
					// identifier ABC and customers the text is
					// TRANSPOSE(US_UNIV("COMPARE_EBD_ADRS(ABC,CUST,FA_SALES_USD,3)")).
					if (m_sCurrIdent.Length > 0 && m_bCompsPeersAccess)
					{
						formula = "TRANSPOSE(US_UNIV(\"COMPARE_EBD_ADRS(";
						formula += m_sCurrIdent;
						formula += ",";
						switch( selection)
						{
							case "ID_CP_ADD_CMPNY_CUSTOMERS":
								formula += "CUST";
								break;
							case "ID_CP_ADD_CMPNY_PARTNERS":
								formula += "PRTNR";
								break;
							case "ID_CP_ADD_CMPNY_SUPPLIERS":
								formula += "SUPPLR";
								break;
						}
						formula += ",FA_SALES_USD,3)\"))";
					}
					break;

				case ("ID_CP_ADD_AS_CMPOS_CP"):
				case ("ID_CP_ADD_AS_CMPOS_PARTNERS"):
				case ("ID_CP_ADD_AS_CMPOS_CUSTOMERS"):
				case ("ID_CP_ADD_AS_CMPOS_SUPPLIERS"):
					string sParentEquity = "";
					// These tags build one result from the parent equity rather than a formula.
					// For example, "INDEX:COMPS_" plus parent "XYZ" gives "INDEX:COMPS_XYZ". If no
					// parent is found the list stays empty.
					if (GetParentEquity(out sParentEquity))
					{
						string modifier = "";
						switch( selection)
						{
							case "ID_CP_ADD_AS_CMPOS_CP":
								modifier = "INDEX:COMPS_";
								break;
							case "ID_CP_ADD_AS_CMPOS_CUSTOMERS":
								modifier = "INDEX:CUSTOMERS_";
								break;
							case "ID_CP_ADD_AS_CMPOS_PARTNERS":
								modifier = "INDEX:PARTNERS_";
								break;
							case "ID_CP_ADD_AS_CMPOS_SUPPLIERS":
								modifier = "INDEX:SUPPLIERS_";
								break;
						}
						if (modifier.Length > 0)
						{
							vectResults.Add(modifier + sParentEquity);
						}
					}
					break;
				default:
					// Every tag not matched above must have an entry in m_mapBMCode, since the
					// indexer throws KeyNotFoundException for a missing key.
					formula = m_mapBMCode[selection];
					break;
			}

			string localCurr;
			// If formula evaluation yields nothing usable, the local index is appended as a
			// fallback, except for the listed tags. Those tags end with an empty list instead.
			if (formula.Length > 0 && !GetBenchmark(formula, ref vectResults) &&
				"ID_FI_MENU_TREASURY" != selection &&
				"ID_CP_ADD_CMPNY_CP" != selection &&
				"ID_CP_ADD_CMPNY_CUSTOMERS" != selection &&
				"ID_CP_ADD_CMPNY_PARTNERS" != selection &&
				"ID_CP_ADD_CMPNY_SUPPLIERS" != selection)
			{
				if (GetLocalIndex(m_sCurrIdent, out localCurr))
					vectResults.Add(localCurr);
			}

			// A lone "@NA" means no data, so it is turned into an empty list before it is stored
			// or cached.
			if (vectResults.Count == 1 && "@NA" == vectResults[0])
				vectResults.Clear();

			List<string> vectPrevResults;
			// The list that was current for this tag becomes the previous results.
			// GetMenuSelectionResultsImpl can then return either the old or the new list.
			if (m_mapMenuItemToCurrResults.TryGetValue(selection, out vectPrevResults))
				m_mapMenuItemToPrevResults[selection] = vectPrevResults;

			m_mapMenuItemToCurrResults[selection] = vectResults;
								
			// save results to cache
			if (m_sCurrIdent.Length > 0)
			{
				// Results are cached per tag and per identifier only when an identifier is set.
				if (!m_mapMenuItemsToAppIdToResults.ContainsKey(selection))
					m_mapMenuItemsToAppIdToResults.Add(selection, new Dictionary<string, List<string>>());

				// save results to cache
				m_mapMenuItemsToAppIdToResults[selection][m_sCurrIdent] = vectResults;
			}

			if (!m_setCurrMenuSelections.Contains(selection))
			{
				if (!m_bmarkMenuParams.m_bMultiSelect)
					ClearCurrMenuSelection();

				m_setCurrMenuSelections.Add(selection);
			}

			// Only the tag's own menu item is checked here; unchecking others is left to the
			// selection-clearing path.
			MenuItem item = FindMenuItemByTag(m_menu, selection);
			if (item!=null) item.IsChecked = true;

			return true;
		}


		/// <summary>
		/// Recomputes every current selection for the current identifier and fires all of them at
		/// once through FireOnMenuItemRecalc. The wait cursor is reset in finally even if a
		/// calculation throws.
		/// </summary>
		private void  RecalculateMenuSelectionsImpl()
		{
			try
			{
				Mouse.OverrideCursor = Cursors.Wait;

				Dictionary<string, List<string>> newlyComputedSelections = new Dictionary<string, List<string>>();
				// Each recalculated item gets its own list, so every entry in
				// newlyComputedSelections holds only that item's results.
				foreach (string item in m_setCurrMenuSelections)
				{
					List<string> appIds = new List<string>();
					// The lookup tag is skipped because its results come only from the dialog, so
					// it is absent from the recalculated map. Since CalculateMenuSelection always
					// returns true, every other current tag gets an entry.
					if ("ID_BENCHMARK_LOOKUP" != item && CalculateMenuSelection(item, ref appIds))
						newlyComputedSelections[item] = appIds;
				}

				FireOnMenuItemRecalc(newlyComputedSelections);
			}
			finally
			{
				Mouse.OverrideCursor = null;
			}
		}

		/// <summary>
		/// Returns true for any non-empty symbol, so the fallback in CalculateMenuSelection always
		/// adds an entry when an identifier is set. The result is either the literal code, the
		/// uppercased evaluation result, or the symbol itself.
		/// </summary>
		private bool GetLocalIndex(string sSymbol, out string sLocalIndex)
		{
			sLocalIndex = "";
			if (sSymbol.Length == 0)
				return false;

			// The code is chosen by the current price database, m_sPriceDB. A value with no "@" is
			// used as the index directly without evaluation.
			string func = m_mapLMICode[m_sPriceDB];
			// check if formula
			if (!func.Contains("@"))
			{
				sLocalIndex = func;
				return true;
			}

			List<string> vectFqlResults;
			if (m_utils.EvaluateFqlFormula(func, sSymbol, out vectFqlResults) && vectFqlResults.Count>0)
				sLocalIndex = vectFqlResults[0].ToUpper();
			// An empty or "@NA" evaluation result falls back to the input symbol. For example,
			// "@NA" for symbol ABC gives "ABC".
			if (sLocalIndex.Length == 0 || sLocalIndex == "@NA")
				sLocalIndex = sSymbol;

			return true;
		}

		/// <summary>
		/// Tries the predefined-benchmark formula first, then falls back to the local index. It
		/// returns false only when no identifier is set, because GetLocalIndex succeeds for any
		/// non-empty identifier.
		/// </summary>
		private bool GetPredefinedBmark(ref List<string> vectResults)
		{
			if (m_sCurrIdent.Length == 0) return false;

			// get benchmark here
			string func = "STRING_ARRAY CALL1=OFDB_T('DEFN_BM','BENCH');STRING_ARRAY CALL2=OFDB_T('CLIENT:DEFN_BM','BENCH');IF(DOES_NOT_CONTAIN(UPPERCASE(CALL1),'INVALID')&&!ISNA(CALL1),CALL1,IF(DOES_NOT_CONTAIN(UPPERCASE(CALL2),'INVALID')&&!ISNA(CALL2),CALL2,DB('DEFN_BM','BENCH')@DB('CLIENT:DEFN_BM','BENCH')))";

			if (this.GetBenchmark(func, ref vectResults))
			return true;

			// default
			string locIndex;
			if (GetLocalIndex(m_sCurrIdent, out locIndex))
			{
				vectResults.Add(locIndex);
					return true;
			}

			return false;
		}

		/// <summary>
		/// Evaluates formula against m_sCurrIdent and appends each non-empty result in upper case.
		/// It returns false without evaluating if either string is empty.
		/// </summary>
		private bool GetBenchmark(string formula, ref List<string> vectResults)
		{
			if (formula.Length == 0 || m_sCurrIdent.Length == 0)
				return false;

			List<string> vectRes;
			if (m_utils.EvaluateFqlFormula(formula, m_sCurrIdent, out vectRes))
			{
				int numRes = vectRes.Count;
				for (int i=0; i<numRes; ++i)
				{
					if (vectRes[i].Length>0)
						vectResults.Add(vectRes[i].ToUpper());
				}
			}

			// The check covers the whole list, including entries present before the call, and a
			// failure clears all of them. For example, results ["", "@na"] add only "@NA", so the
			// list is cleared and false is returned.
			if (vectResults.Count == 0 || (vectResults.Count == 1 && "@NA" == vectResults[0]))
			{
				vectResults.Clear();
				return false;
			}

			return true;
		}

		/// <summary>
		/// Sets sParentEquity to the first evaluation result in upper case. It returns false,
		/// leaving "", when there is no identifier, the evaluation fails, or the first result is
		/// empty.
		/// </summary>
		private bool GetParentEquity(out string sParentEquity)
		{
			sParentEquity = "";
			if (m_sCurrIdent.Length == 0)
				return false;

			string formula = "FSYM_PARENT_EQUITY()";

			List<string> vectFqlResults;
			if (m_utils.EvaluateFqlFormula(formula, m_sCurrIdent, out vectFqlResults) && 
				vectFqlResults.Count>0 && vectFqlResults[0].Length != 0)
			{
				sParentEquity = vectFqlResults[0].ToUpper();
				return true;
			}

			return false;
		}

		private void VerifyFqlFormula(List<string> sFqlIn, out string sFqlOut)
		{
			sFqlOut = "";
		}

		/// <summary>
		/// Answers only for tags in the current selection set and chooses the current or previous
		/// results map. Because the ref list is passed straight to TryGetValue, a tag that is
		/// selected but has no stored list sets vectResults to null and returns false.
		/// </summary>
		private bool GetMenuSelectionResultsImpl( bool getCurrentResults, string menuSelection, ref List<string> vectResults)
		{
			if (m_setCurrMenuSelections.Contains(menuSelection))
			{
				Dictionary<string, List<string>> selectionResults = getCurrentResults ? 
							m_mapMenuItemToCurrResults : this.m_mapMenuItemToPrevResults;

                if (selectionResults.TryGetValue(menuSelection, out vectResults))
				return true;
			}

			return false;
		}

		
		///BenchmarkLookupMenuBase meths
		private void ResetDefaultMenuItem()
		{
			// The initial tag is added only when nothing is selected, so an existing selection is
			// never overwritten.
			if (m_bmarkMenuParams.m_iInitialSel.Length > 0 && m_setCurrMenuSelections.Count == 0)
			{
				m_setCurrMenuSelections.Add(m_bmarkMenuParams.m_iInitialSel);
			}
		}

		private void ClearCurrMenuSelection()
		{
		}

		/// <summary>
		/// The four universal-benchmark tags clear the menu and return before the selection logic.
		/// Every other path falls through to the m_menu.Clear() at the end.
		/// </summary>
		private void HandleMenuSelection(string selection)
		{
			switch (selection)
			{
				case ("ID_BENCHMARK_LOOKUP"):
					OnIDLookup();
					break;
				case ("ID_BMARK_UNIV_LOOKUP_EQUITY"):
					m_menu.Clear();
					FireOnUBLookupEquity();
					return;
				case ("ID_BMARK_UNIV_LOOKUP_DEBT"):
					m_menu.Clear();
					FireOnUBLookupDebt();
					return;
				case ("ID_BMARK_UNIV_CR_COMPOS_EQUITY"):
					m_menu.Clear();
					FireOnUBCreateCompositeEquity();
					return;
				case ("ID_BMARK_UNIV_CR_COMPOS_DEBT"):
					m_menu.Clear();
					FireOnUBCreateCompositeDebt();
					return;
				default:
					try
					{
						Mouse.OverrideCursor = Cursors.Wait;

						List<string> vectResults = new List<string>();
						List<string> vectStored;
						// clicking the same item again should toggle a deselection, current selections > vectAppId size tells you the returned vector is saved to multiple menu items
						if (m_setCurrMenuSelections.Contains(selection) &&
							m_mapMenuItemToCurrResults.TryGetValue(selection, out vectStored) && m_bmarkMenuParams.m_bMultiSelect )
						{
							vectResults = vectStored;
							// check for other menu items share the current results
							List<string> affectedMenuItems = new List<string>();
							foreach (string sM in m_setCurrMenuSelections)
							{
								List<string> vectClrResults;
								// Lists are compared by reference, so this only matches menu items
								// whose results are the very same list instance, not items with
								// equal contents.
								if (m_mapMenuItemToCurrResults.TryGetValue(sM, out vectClrResults) && vectClrResults == vectResults)
									affectedMenuItems.Add(sM);
							}

							// The current list is recorded as previous before any shared item is
							// cleared.
							m_mapMenuItemToPrevResults[selection] = m_mapMenuItemToCurrResults[selection];
							// The old list instance is kept as the previous results, so a new empty
							// list replaces the current results and the vector later passed to
							// FireOnMenuItemRemove stays intact.
							m_mapMenuItemToCurrResults[selection] = new List<string>();
							int cnt = affectedMenuItems.Count;
							for (int i=0; i<cnt; ++i)
								ClearMenuSelection(affectedMenuItems[i]);

							// Listeners receive the removed list itself so they can drop exactly
							// those identifiers.
							FireOnMenuItemRemove(vectResults);
						}
						else if (CalculateMenuSelection(selection, ref vectResults))
						{
							Dictionary<string, List<string>> menuSelMap = new Dictionary<string, List<string>>();
							menuSelMap[selection] = vectResults;
							FireOnMenuItemSelection(menuSelMap);
						}
					}
					finally
					{
						Mouse.OverrideCursor = null;
					}

					break;
			}

			// delete current menu to force recalculate on next menu itemsignal
			m_menu.Clear();

		}

		/// <summary>
		/// Each handler captures its own tag string, so every menu item routes to
		/// HandleMenuSelection with the tag it was built with.
		/// </summary>
		private RoutedEventHandler CreateEventHandler(string code)
		{
			return (object o, RoutedEventArgs e) =>
			{
				this.HandleMenuSelection(code);
			};
		}

		private void BuildMenu()
		{
			// clear existing menu
			m_menu.Clear();

			string menuType;
			// The fixed-income layout is used only when the BMARK_MENU_TYPE argument is exactly
			// "BMARK_MENU_FIXED_INCOME"; a missing or different value gives the default layout.
			if (m_bmarkMenuParams.m_mapArgs.TryGetValue("BMARK_MENU_TYPE", out menuType) &&
				"BMARK_MENU_FIXED_INCOME" == menuType)
			{
				// Fixed income menu
				m_menu.Add(m_utils.CreateMenuItem("_Treasury", CreateEventHandler("ID_FI_MENU_TREASURY"), "ID_FI_MENU_TREASURY"));
				BuildCorpSovBondsSubmenus<ContextMenu>(this);
				m_menu.Add(m_utils.CreateMenuItem("Identifier Lookup...", CreateEventHandler("ID_BENCHMARK_LOOKUP"), "ID_BENCHMARK_LOOKUP"));
			}
			else
			{
				// Default Menu
				m_menu.Add(m_utils.CreateMenuItem("_Local Market Index", CreateEventHandler("ID_USE_LOCAL_INDEX"), "ID_USE_LOCAL_INDEX"));
				
				// MSCI LEVEL 2 Menu
				BuildMSCIMenu();
				BuildMSCIUSMenu();			
				BuildHSBCSmallEuroMenu();
				BuildFTSEGlobalAllCapMenu();
				BuildFTSEGlobalSmallCapMenu();
				BuildFTSEAllWorldMenu();
				BuildFTSEWorldMenu();
				BuildFTSEUKMenu();
				BuildFTSEEuropeMenu();
				BuildFTSEJSEAfricaMenu();
				BuildFTSEXinhuaMenu();
				BuildSnPMenu();
				BuildSnPASXMenu();
				BuildRussellMenu();
				BuildFDSAggsMenu();
				BuildDJStoxxMenu();
				BuildMuniBondsMenu();
				BuildCorpSovBondsMenu();

				// The composite items are only offered in multi-select mode.
				if(m_bmarkMenuParams.m_bMultiSelect)
					BuildCompsPeersMenu();

				if (m_bmarkMenuParams.m_addUBLookupMenu)
					AddUBLookupMenu();

				if (m_bmarkMenuParams.m_addUBCreateComposMenu)
					AddUBCreateComposMenu();

				m_menu.Add(m_utils.CreateMenuItem("Identifier Lookup...", CreateEventHandler("ID_BENCHMARK_LOOKUP"), "ID_BENCHMARK_LOOKUP"));
				m_menu.Add(m_utils.CreateMenuItem("Predefined Benchmark", CreateEventHandler("ID_PREDEFINED_BENCHMARK"), "ID_PREDEFINED_BENCHMARK"));
			}

			// A fresh menu has nothing checked, so the check marks of the surviving selections are
			// restored here; tags with no item in this layout are skipped.
			foreach (string item in m_setCurrMenuSelections)
			{
				MenuItem pmi = FindMenuItemByTag(m_menu, item);
				if (pmi!=null) pmi.IsChecked = true;
			}
		}

		private void BuildMSCIMenu()
		{
			// m_bMSCICtryAccess gates the whole submenu and m_bMSCIAccess gates the three nested
			// groups. m_bMSCIGrpAccess, m_bMSCIEafeAccess and m_bMSCIACGrpAccess each add the same
			// kind of entries to all three groups.
			if (m_bMSCICtryAccess)
			{
				// Parent items get a null handler and an empty tag, so clicking them triggers no
				// selection, and FindMenuItemByTag has no tag to match them on.
				MenuItem miMSCI = m_utils.CreateMenuItem("_MSCI", null, "");
				m_menu.Add(miMSCI);

				miMSCI.Items.Add(m_utils.CreateMenuItem("_Country", CreateEventHandler("ID_COUNTRY_INDEX"), "ID_COUNTRY_INDEX"));
			
				if (m_bMSCIAccess)
				{
					// Sector
					MenuItem miSector = m_utils.CreateMenuItem("_Sector", null, "");
					miMSCI.Items.Add(miSector);
					if (m_bMSCIGrpAccess)
						miSector.Items.Add(m_utils.CreateMenuItem("_Country/Sector", CreateEventHandler("ID_COUNTRY_SEC"), "ID_COUNTRY_SEC"));

					miSector.Items.Add(m_utils.CreateMenuItem("_World", CreateEventHandler("ID_WORLD_SEC"), "ID_WORLD_SEC"));
					miSector.Items.Add(m_utils.CreateMenuItem("_AC World", CreateEventHandler("ID_AC_WORLD_SEC"), "ID_AC_WORLD_SEC"));
					miSector.Items.Add(m_utils.CreateMenuItem("_Emerging Markets", CreateEventHandler("ID_EMF_SEC"), "ID_EMF_SEC"));
					miSector.Items.Add(m_utils.CreateMenuItem("E_urope", CreateEventHandler("ID_EUROPE_SEC"), "ID_EUROPE_SEC"));
	
					if (m_bMSCIEafeAccess)
						miSector.Items.Add(m_utils.CreateMenuItem("EA_FE", CreateEventHandler("ID_EAFE_SEC"), "ID_EAFE_SEC"));

					if (m_bMSCIACGrpAccess)
					{
						miSector.Items.Add(m_utils.CreateMenuItem("AC Asia Pacific", CreateEventHandler("ID_MSCI_AC_APAC_SEC"), "ID_MSCI_AC_APAC_SEC"));
						miSector.Items.Add(m_utils.CreateMenuItem("AC Asia Pacific x JP", CreateEventHandler("ID_MSCI_AC_APACXJ_SEC"), "ID_MSCI_AC_APACXJ_SEC"));
					}
					
					// IndGrp
					MenuItem miIndGrp = m_utils.CreateMenuItem("I_ndustry Group", null, "");
					miMSCI.Items.Add(miIndGrp);
					if (m_bMSCIGrpAccess)
						miIndGrp.Items.Add(m_utils.CreateMenuItem("_Country/Industry Group", CreateEventHandler("ID_COUNTRY_INDG"), "ID_COUNTRY_INDG"));

					miIndGrp.Items.Add(m_utils.CreateMenuItem("_World", CreateEventHandler("ID_WORLD_INDG"), "ID_WORLD_INDG"));
					miIndGrp.Items.Add(m_utils.CreateMenuItem("_AC World", CreateEventHandler("ID_AC_WORLD_INDG"), "ID_AC_WORLD_INDG"));
					miIndGrp.Items.Add(m_utils.CreateMenuItem("_Emerging Markets", CreateEventHandler("ID_EMF_INDG"), "ID_EMF_INDG"));
					miIndGrp.Items.Add(m_utils.CreateMenuItem("E_urope", CreateEventHandler("ID_EUROPE_INDG"), "ID_EUROPE_INDG"));
	
					if (m_bMSCIEafeAccess)
						miIndGrp.Items.Add(m_utils.CreateMenuItem("EA_FE", CreateEventHandler("ID_EAFE_INDG"), "ID_EAFE_INDG"));

					if (m_bMSCIACGrpAccess)
					{
						miIndGrp.Items.Add(m_utils.CreateMenuItem("AC Asia Pacific", CreateEventHandler("ID_MSCI_AC_APAC_IG"), "ID_MSCI_AC_APAC_IG"));
						miIndGrp.Items.Add(m_utils.CreateMenuItem("AC Asia Pacific x JP", CreateEventHandler("ID_MSCI_AC_APACXJ_IG"), "ID_MSCI_AC_APACXJ_IG"));
					}
						
					// Industry
					MenuItem miIndustry = m_utils.CreateMenuItem("_Industry", null, "");
					miMSCI.Items.Add(miIndustry);
					if (m_bMSCIGrpAccess)
						miIndustry.Items.Add(m_utils.CreateMenuItem("_Country/Industry", CreateEventHandler("ID_COUNTRY_IND"), "ID_COUNTRY_IND"));

					miIndustry.Items.Add(m_utils.CreateMenuItem("_World", CreateEventHandler("ID_WORLD_IND"), "ID_WORLD_IND"));
					miIndustry.Items.Add(m_utils.CreateMenuItem("_AC World", CreateEventHandler("ID_AC_WORLD_IND"), "ID_AC_WORLD_IND"));
					miIndustry.Items.Add(m_utils.CreateMenuItem("_Emerging Markets", CreateEventHandler("ID_EMF_IND"), "ID_EMF_IND"));
					miIndustry.Items.Add(m_utils.CreateMenuItem("E_urope", CreateEventHandler("ID_EUROPE_IND"), "ID_EUROPE_IND"));

					if (m_bMSCIEafeAccess)
						miIndustry.Items.Add(m_utils.CreateMenuItem("EA_FE", CreateEventHandler("ID_EAFE_IND"), "ID_EAFE_IND"));
					
					if (m_bMSCIACGrpAccess)
					{
						miIndustry.Items.Add(m_utils.CreateMenuItem("AC Asia Pacific", CreateEventHandler("ID_MSCI_AC_APAC_IND"), "ID_MSCI_AC_APAC_IND"));
						miIndustry.Items.Add(m_utils.CreateMenuItem("AC Asia Pacific x JP", CreateEventHandler("ID_MSCI_AC_APACXJ_IND"), "ID_MSCI_AC_APACXJ_IND"));
					}
				} // m_bMSCIAccess
			} // m_bMSCICtryAccess
		} // BuildMSCIMenu
	}
}
