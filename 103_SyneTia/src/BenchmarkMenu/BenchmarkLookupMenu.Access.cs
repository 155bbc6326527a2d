/*
 * Builds WPF menu items into m_menu according to entitlement codes reported by m_utils.HasCode.
 * SetupCACCESS turns those codes into boolean access flags, and builders such as
 * BuildCompsPeersMenu read those flags, so the setup has to run first or the builders see whatever
 * values the flags already held. Each leaf item is created with a string tag equal to its command
 * id, and FindMenuItemByTag walks the tree depth-first to find an item by that tag. Event argument
 * classes and delegates for selection, recalculation and removal are declared alongside.
 */
using System.Collections.Generic;
using System.Windows.Controls;
using SyneTia.ApiStructs;
using static SyneTia.ApiStructs.StructMethods;

namespace SyneTia.BenchmarkMenu
{
    /// <summary>
    /// Constructs a benchmark lookup menu at run-time based on client number, primary ID type, etc.
    /// </summary>
    internal partial class BenchmarkLookupMenu
    {
        /// <summary>
        /// Creates and populates the CP menu
        /// </summary>
        private void BuildCompsPeersMenu()
        {
            // Top-level menu
            MenuItem cpMenu = m_utils.CreateMenuItem("Comps / Peers");
            // The parent is added before its children are filled in; since the collection holds
            // the same object, items added afterwards still show up under it.
            m_menu.Add(cpMenu);

            // Add Companies menu
            MenuItem addCompaniesMenu = m_utils.CreateMenuItem("Add Companies");
            cpMenu.Items.Add(addCompaniesMenu);
            // This entry is added for every user, while the three entries below need
            // m_bCompsPeersAccess, which SetupCACCESS sets from 00FFN or 00FFG or from the
            // all-access code.
            addCompaniesMenu.Items.Add(m_utils.CreateMenuItem("Competitors / Peers", CreateEventHandler("ID_CP_ADD_CMPNY_CP"), "ID_CP_ADD_CMPNY_CP"));
            if (m_bCompsPeersAccess)
            {
                addCompaniesMenu.Items.Add(m_utils.CreateMenuItem("Customers", CreateEventHandler("ID_CP_ADD_CMPNY_CUSTOMERS"), "ID_CP_ADD_CMPNY_CUSTOMERS"));
                addCompaniesMenu.Items.Add(m_utils.CreateMenuItem("Partners", CreateEventHandler("ID_CP_ADD_CMPNY_PARTNERS"), "ID_CP_ADD_CMPNY_PARTNERS"));
                addCompaniesMenu.Items.Add(m_utils.CreateMenuItem("Suppliers", CreateEventHandler("ID_CP_ADD_CMPNY_SUPPLIERS"), "ID_CP_ADD_CMPNY_SUPPLIERS"));
            }

            // Add As Composite menu
            MenuItem addComposMenu = m_utils.CreateMenuItem("Add as Composite");
            // The layout mirrors Add Companies, but each entry uses the composite command id in
            // place of the add-company one.
            cpMenu.Items.Add(addComposMenu);
            addComposMenu.Items.Add(m_utils.CreateMenuItem("Competitors / Peers", CreateEventHandler("ID_CP_ADD_AS_CMPOS_CP"), "ID_CP_ADD_AS_CMPOS_CP"));
            if (m_bCompsPeersAccess)
            {
                addComposMenu.Items.Add(m_utils.CreateMenuItem("Customers", CreateEventHandler("ID_CP_ADD_AS_CMPOS_CUSTOMERS"), "ID_CP_ADD_AS_CMPOS_CUSTOMERS"));
                addComposMenu.Items.Add(m_utils.CreateMenuItem("Partners", CreateEventHandler("ID_CP_ADD_AS_CMPOS_PARTNERS"), "ID_CP_ADD_AS_CMPOS_PARTNERS"));
                addComposMenu.Items.Add(m_utils.CreateMenuItem("Suppliers", CreateEventHandler("ID_CP_ADD_AS_CMPOS_SUPPLIERS"), "ID_CP_ADD_AS_CMPOS_SUPPLIERS"));
            }
        }

        /// <summary>
        /// Construct the Screen for IDs... menu item for the universe builder
        /// </summary>
        private void AddUBLookupMenu()
        {
            // These two codes select one of four layouts: a submenu, a single equity item, a
            // single debt item, or nothing at all.
            bool hasEquity = m_utils.HasCode("00UNE");
            bool hasDebt = m_utils.HasCode("00UND");

            // Both
            if (hasEquity && hasDebt)
            {
                // With both codes, the parent has no handler and only groups the two leaves, each
                // bound to its own command.
                MenuItem screenForIdsMenu = m_utils.CreateMenuItem("Screen for IDs...");
                m_menu.Add(screenForIdsMenu);
                screenForIdsMenu.Items.Add(m_utils.CreateMenuItem("Equity...", CreateEventHandler("ID_BMARK_UNIV_LOOKUP_EQUITY"), "ID_BMARK_UNIV_LOOKUP_EQUITY"));
                screenForIdsMenu.Items.Add(m_utils.CreateMenuItem("Debt...", CreateEventHandler("ID_BMARK_UNIV_LOOKUP_DEBT"), "ID_BMARK_UNIV_LOOKUP_DEBT"));
                return;
            }

            // Equity only
            if (hasEquity)
            {
                // With a single code, one leaf with the same label goes straight onto the top
                // level, so the label alone does not tell which command runs.
                m_menu.Add(m_utils.CreateMenuItem("Screen for IDs...", CreateEventHandler("ID_BMARK_UNIV_LOOKUP_EQUITY"), "ID_BMARK_UNIV_LOOKUP_EQUITY"));
                return;
            }

            // Debt only
            if (hasDebt)
            {
                // When neither code is held, the method adds nothing.
                m_menu.Add(m_utils.CreateMenuItem("Screen for IDs...", CreateEventHandler("ID_BMARK_UNIV_LOOKUP_DEBT"), "ID_BMARK_UNIV_LOOKUP_DEBT"));
            }
        }

        /// <summary>
        /// Construct the Create Composite... menu item for the universe builder
        /// </summary>
        private void AddUBCreateComposMenu()
        {
            bool hasEquity = m_utils.HasCode("00UNE");
            bool hasDebt = m_utils.HasCode("00UND");

            // Both-codes and equity-only produce the same equity item, while debt-only or no codes
            // add nothing.
            if (hasEquity && hasDebt)
            {
                m_menu.Add(m_utils.CreateMenuItem("Create Composite...", CreateEventHandler("ID_BMARK_UNIV_CR_COMPOS_EQUITY"), "ID_BMARK_UNIV_CR_COMPOS_EQUITY"));
                return;
            }

            if (hasEquity)
            {
                m_menu.Add(m_utils.CreateMenuItem("Create Composite...", CreateEventHandler("ID_BMARK_UNIV_CR_COMPOS_EQUITY"), "ID_BMARK_UNIV_CR_COMPOS_EQUITY"));
            }
        }

        /// <summary>
        /// Checks all the permissions necessary for building the context menu for the ID widget
        /// </summary>
        /// <returns></returns>
        private bool SetupCACCESS()
        {
            // This user code always gets all access
            if (m_utils.HasCode("*BelreVoUser*"))
            {
                // The chained assignments set to true every flag that the per-code path below
                // computes, 38 in all, without checking any other code.
                m_bAggAccess = m_bEarningsEstimatesEnabled = m_bEstimateAccess = m_bFTAWAccess = m_bFTGAllCapAccess = m_bFTGSmallCapAccess = true;
                m_bFTSEEuropeanAccess = m_bFTSEEurFEMAccess = m_bFTSEEurFE2Access = m_bFTSEJSEAccess = m_bFTSEXinhuaAccess = m_bFTSPAccess = m_bFTUK1Access = m_bFTUK2Access = true;
                m_bMSCIGrpAccess = m_bMSCIACGrpAccess = m_bMSCIEafeAccess = m_bMSCIAccess = m_bMSCICtryAccess = m_bMSCIUSAccess = m_bMSCIUSCapAccess = true;
                m_bPDSWriteAccess = m_bReutersGlobalAccess = m_bRUSSAccess = m_bRUSSMicroAccess = m_bRussellNomuraAccess = m_bSTOXXAccess = m_bSPASXAccess = true;
                m_bAccMuni = m_bAccMuniBarclays = true;
                m_bAccCpSv = m_bAccCpSvRatings = m_bAccCpSvBarclays = m_bAccCpSvBofA = m_bAccCpSvCiti = m_bAccCpSvJPM = m_bAccCpSvIBOXX = true;
                m_bCompsPeersAccess = true;
                // Both paths return true, so callers cannot use the result to tell the two paths
                // apart.
                return true;
            }

            // Otherwise check each individual codes
            m_bAggAccess = m_utils.HasCode("00FSW") || m_utils.HasCode("00FGA");
            m_bSTOXXAccess = m_utils.HasCode("00STX") || m_utils.HasCode("00SXI");
            m_bMSCIGrpAccess = m_utils.HasCode("00MMD") || m_utils.HasCode("00MME") || m_utils.HasCode("00MMA");
            // Unlike the group flag above, 00MMD alone does not grant this flag.
            m_bMSCIACGrpAccess = m_utils.HasCode("00MME") || m_utils.HasCode("00MMA");
            m_bMSCIEafeAccess = m_utils.HasCode("00MMD");
            m_bMSCICtryAccess = m_utils.HasCode("00MSA") || m_utils.HasCode("00MS2") || m_utils.HasCode("00MS4") || m_utils.HasCode("00MS3") || m_utils.HasCode("00MSV");
            // This line reads m_bMSCIGrpAccess, so it must stay after that flag is computed; e.g.
            // 00MS3 alone gives country access but not this flag, while 00MS3 plus 00MMD gives
            // both.
            m_bMSCIAccess = m_utils.HasCode("00MSA") || m_utils.HasCode("00MS2") || m_utils.HasCode("00MS4") ||
                            (m_bMSCIGrpAccess && (m_utils.HasCode("00MS3") || m_utils.HasCode("00MSV")));
            m_bMSCIUSAccess = m_utils.HasCode("00MSI");
            // This builds on m_bMSCIUSAccess from the line above, so the order matters; holding
            // 00MSI alone also sets this flag.
            m_bMSCIUSCapAccess = m_bMSCIUSAccess || m_utils.HasCode("00MEI") || m_utils.HasCode("00MI7") || m_utils.HasCode("00MIR");
            m_bFTAWAccess = m_utils.HasCode("00FW1") || m_utils.HasCode("00FW2") ||
                            m_utils.HasCode("00FA4") || m_utils.HasCode("00FW3") ||
                            m_utils.HasCode("00FW4") || m_utils.HasCode("00FGL") ||
                            m_utils.HasCode("00FG2");
            // This reuses m_bFTAWAccess and must follow it, so any of the FTAW codes also grants
            // this flag.
            m_bFTSPAccess = m_utils.HasCode("00FA1") || m_utils.HasCode("00FA2")
                           || m_bFTAWAccess;
            m_bFTUK1Access = m_utils.HasCode("00FS1");
            m_bFTUK2Access = m_utils.HasCode("00FS2");
            m_bFTSEEuropeanAccess = m_utils.HasCode("00FE1") || m_utils.HasCode("00FE2") ||
                                    m_utils.HasCode("00FA4");
            // 00FA4 appears in several of these expressions; a user holding only 00FA4 gets FTAW,
            // FTSP, European, FEM, JSE, Xinhua, all-cap and small-cap access, but not UK1, UK2 or
            // FE2.
            m_bFTSEEurFEMAccess = m_utils.HasCode("00FEM") || m_utils.HasCode("00FA4");
            m_bFTSEEurFE2Access = m_utils.HasCode("00FE2");
            m_bFTSEJSEAccess = m_utils.HasCode("00JSE") || m_utils.HasCode("00FA4");
            m_bFTSEXinhuaAccess = m_utils.HasCode("00FXA") ||
                                  m_utils.HasCode("00FXB") ||
                                  m_utils.HasCode("00FXT") ||
                                  m_utils.HasCode("00FA4");
            m_bFTGAllCapAccess = m_utils.HasCode("00FGL") ||
                                 m_utils.HasCode("00FG2") ||
                                 m_utils.HasCode("00FA4");
            // This depends on m_bFTGAllCapAccess from the line above, so every all-cap grant is
            // also a small-cap grant.
            m_bFTGSmallCapAccess = m_bFTGAllCapAccess ||
                                   m_utils.HasCode("00FSC") ||
                                   m_utils.HasCode("00FC2");
            m_bRUSSAccess = m_utils.HasCode("00RUS") || m_utils.HasCode("00RIC");
            m_bRUSSMicroAccess = m_utils.HasCode("00RMC");
            m_bPDSWriteAccess = m_utils.HasCode("22");
            m_bEarningsEstimatesEnabled = m_utils.HasCode("00ID1") || m_utils.HasCode("00ID2") ||
                                          m_utils.HasCode("00ID3") || m_utils.HasCode("00ID4") ||
                                          m_utils.HasCode("00IDA") || m_utils.HasCode("00IDC") ||
                                          m_utils.HasCode("00IDJ") || m_utils.HasCode("00IRA") ||
                                          m_utils.HasCode("00IRC") || m_utils.HasCode("00IRJ") ||
                                          m_utils.HasCode("91") || m_utils.HasCode("00IR3") ||
                                          m_utils.HasCode("00IR4") || m_utils.HasCode("00IR2") ||
                                          m_utils.HasCode("00II") || m_utils.HasCode("29") ||
                                          m_utils.HasCode("00MC1") || m_utils.HasCode("00MC2") ||
                                          m_utils.HasCode("00MC3") || m_utils.HasCode("00EC1") ||
                                          m_utils.HasCode("00EC2") || m_utils.HasCode("00EC3");
            // This is a plain copy of the flag computed above, so it must come after that
            // expression, and the two flags always match on this path.
            m_bEstimateAccess = m_bEarningsEstimatesEnabled;
            m_bReutersGlobalAccess = m_utils.HasCode("00MG1") || m_utils.HasCode("00RGL") ||
                                     m_utils.HasCode("00RNA") || m_utils.HasCode("00REU") || m_utils.HasCode("00RAP");
            m_bRussellNomuraAccess = m_utils.HasCode("00RNI") || m_utils.HasCode("00RNP");
            m_bSPASXAccess = m_utils.HasCode("00SPD");

            m_bAccMuni = m_utils.HasCode("00MTM");
            // All three codes are required here, whereas the corporate Barclays flag below needs
            // only 00LB1.
            m_bAccMuniBarclays = m_utils.HasCode("00LB1") && m_utils.HasCode("00LB3") && m_utils.HasCode("00MDF");

            // Both flags in these two lines need both of their codes; holding just one leaves the
            // flag false.
            m_bAccCpSv = m_utils.HasCode("00MGT") && m_utils.HasCode("00TFI");
            m_bAccCpSvRatings = m_utils.HasCode("00SPC") && m_utils.HasCode("00MDY");
            m_bAccCpSvBarclays = m_utils.HasCode("00LB1");
            m_bAccCpSvBofA = m_utils.HasCode("00FMX");
            m_bAccCpSvCiti = m_utils.HasCode("00SB1");
            m_bAccCpSvJPM = m_utils.HasCode("00JFI");
            m_bAccCpSvIBOXX = m_utils.HasCode("00IXI");

            m_bCompsPeersAccess = m_utils.HasCode("00FFN") || m_utils.HasCode("00FFG");
            return true;
        }

        /// <summary>
        /// Finds a menu item by its tag
        /// </summary>
        /// <param name="menu">The menu to search</param>
        /// <param name="tag">The item to find</param>
        /// <returns>The item, or null if not found</returns>
        private MenuItem FindMenuItemByTag(System.Collections.ObjectModel.ObservableCollection<MenuItem> menu, string tag)
        {
            // The search is depth-first and pre-order: each top-level item is checked, then all of
            // its descendants, before moving on to the next top-level item, so the first match
            // wins when tags repeat. A null Tag casts to null and matches only a null tag
            // argument.
            foreach (MenuItem item in menu)
            {
                if ((string)item.Tag == tag)
                {
                    return item;
                }
                MenuItem found = FindMenuItemByTagHelper(item, tag);
                if (found != null)
                {
                    return found;
                }
            }
            return null; // Not found
        }

        /// <summary>
        /// Helper function for FindMenuItemByTag, recurses through all children
        /// </summary>
        /// <param name="item">The current item</param>
        /// <param name="tag">The tag to search for</param>
        /// <returns></returns>
        private MenuItem FindMenuItemByTagHelper(MenuItem item, string tag)
        {
            // The foreach casts each child to MenuItem, so a child of any other type in Items
            // throws InvalidCastException.
            foreach (MenuItem child in item.Items)
            {
                if ((string)child.Tag == tag)
                {
                    return child;
                }
                MenuItem found = FindMenuItemByTagHelper(child, tag);
                if (found != null)
                {
                    return found;
                }
            }
            // Returning null makes the caller carry on to the next sibling; recursion depth equals
            // the depth of the menu tree.
            return null;
        }
    }

    public delegate void OnMenuItemSelectionHandler(object sender, OnMenuItemSelectionEvent e);
    public class OnMenuItemSelectionEvent
    {
        /// <summary>
        /// The constructor stores the dictionary it receives rather than a copy, so handlers and
        /// the raiser share one instance and see each other's changes.
        /// </summary>
        public Dictionary<string, List<string>> selection;

        public OnMenuItemSelectionEvent(Dictionary<string, List<string>> selection)
        {
            this.selection = selection;
        }
    }

    public delegate void OnMenuItemRecalcHandler(object sender, OnMenuItemRecalcEvent e);
    public class OnMenuItemRecalcEvent
    {
        /// <summary>
        /// This has the same shape as the selection event, which keeps it a distinct type so
        /// recalculation handlers cannot be attached to selection events.
        /// </summary>
        public Dictionary<string, List<string>> selection;

        public OnMenuItemRecalcEvent(Dictionary<string, List<string>> selection)
        {
            this.selection = selection;
        }
    }

    public delegate void OnMenuItemRemoveHandler(object sender, OnMenuItemRemoveEvent e);
    public class OnMenuItemRemoveEvent
    {
        /// <summary>
        /// Removal carries a flat list instead of a keyed dictionary, and the constructor keeps the
        /// caller's reference.
        /// </summary>
        public List<string> selection;

        public OnMenuItemRemoveEvent(List<string> selection)
        {
            this.selection = selection;
        }
    }
}
