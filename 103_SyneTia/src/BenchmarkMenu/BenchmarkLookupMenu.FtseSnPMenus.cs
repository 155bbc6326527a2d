/*
 * Builds the benchmark lookup menu tree in WPF: each method creates one top-level MenuItem,
 * appends it to m_menu, and nests submenus and selectable leaves under it. Container items come
 * from the one-argument m_utils.CreateMenuItem, while each leaf gets a label, a handler from
 * CreateEventHandler and an id string, and the same id is passed to both. Most methods first test
 * access flags held in fields of the partial class and add nothing when those are false;
 * BuildSnPMenu has no such test. Because every method appends to m_menu and to Items collections,
 * call order decides the order in which entries appear.
 */
using System.Windows;
using System.Windows.Controls;

namespace SyneTia.BenchmarkMenu
{
    /// <summary>
    /// Build the lookup -> Benchmark menu.
    /// </summary>
    partial class BenchmarkLookupMenu
    {
        /// <summary>
        /// Build FTSE UK menu submenu.
        /// </summary>
        void BuildFTSEUKMenu()
        {
            // The whole FTSE UK entry is created only when at least one of the two UK access flags
            // is set; with both false the method returns without touching m_menu.
            if (m_bFTUK1Access || m_bFTUK2Access)
            {
                // Container item created with a label only, so it has no handler or id of its own;
                // it just holds the submenus added below.
                MenuItem ftseUK = m_utils.CreateMenuItem("FTSE _UK");
                m_menu.Add(ftseUK);
                
                MenuItem ftseAllShare = m_utils.CreateMenuItem("FTSE _All-Share");
                ftseUK.Items.Add(ftseAllShare);
                // Each leaf passes one id string twice, to CreateEventHandler and as the id
                // argument; keep both copies equal when adding or renaming an entry. Within the
                // All-Share group and the six index groups below, the label "Industry" pairs with
                // the _SEC id, "Sector" with _GRP and "Subsector" with _SSEC.
                ftseAllShare.Items.Add(m_utils.CreateMenuItem("FTSE _All-Share", CreateEventHandler("ID_FTSE_ALLSHARE"), "ID_FTSE_ALLSHARE"));
                ftseAllShare.Items.Add(m_utils.CreateMenuItem("FTSE All-Share Industry", CreateEventHandler("ID_FTSE_ALLSHARE_SEC"), "ID_FTSE_ALLSHARE_SEC"));
                ftseAllShare.Items.Add(m_utils.CreateMenuItem("FTSE All-Share Sector", CreateEventHandler("ID_FTSE_ALLSHARE_GRP"), "ID_FTSE_ALLSHARE_GRP"));
                ftseAllShare.Items.Add(m_utils.CreateMenuItem("FTSE All-Share Subsector", CreateEventHandler("ID_FTSE_ALLSHARE_SSEC"), "ID_FTSE_ALLSHARE_SSEC"));
                // The broader flag is tested first, so a user with both flags gets this full
                // branch: six index groups (350, 350 High Yield, 350 Low Yield, 250, 100, Small
                // Cap) with four leaves each, the index itself plus its three breakdowns.
                if (m_bFTUK2Access)
                {
                    MenuItem ftse_350 = m_utils.CreateMenuItem("FTSE _350");
                    ftseUK.Items.Add(ftse_350);
                    ftse_350.Items.Add(m_utils.CreateMenuItem("FTSE _350", CreateEventHandler("ID_FTSE_350"), "ID_FTSE_350"));
                    ftse_350.Items.Add(m_utils.CreateMenuItem("FTSE 350 Industry", CreateEventHandler("ID_FTSE_350_SEC"), "ID_FTSE_350_SEC"));
                    ftse_350.Items.Add(m_utils.CreateMenuItem("FTSE 350 Sector", CreateEventHandler("ID_FTSE_350_GRP"), "ID_FTSE_350_GRP"));
                    ftse_350.Items.Add(m_utils.CreateMenuItem("FTSE 350 Subsector", CreateEventHandler("ID_FTSE_350_SSEC"), "ID_FTSE_350_SSEC"));

                    MenuItem ftse_350_high = m_utils.CreateMenuItem("FTSE 350 _High Yield");
                    ftseUK.Items.Add(ftse_350_high);
                    ftse_350_high.Items.Add(m_utils.CreateMenuItem("FTSE 350 _High Yield", CreateEventHandler("ID_FTSE_350_HY"), "ID_FTSE_350_HY"));
                    ftse_350_high.Items.Add(m_utils.CreateMenuItem("FTSE 350 High Yield Industry", CreateEventHandler("ID_FTSE_350_HY_SEC"), "ID_FTSE_350_HY_SEC"));
                    ftse_350_high.Items.Add(m_utils.CreateMenuItem("FTSE 350 High Yield Sector", CreateEventHandler("ID_FTSE_350_HY_GRP"), "ID_FTSE_350_HY_GRP"));
                    ftse_350_high.Items.Add(m_utils.CreateMenuItem("FTSE 350 High Yield Subsector", CreateEventHandler("ID_FTSE_350_HY_SSEC"), "ID_FTSE_350_HY_SSEC"));

                    MenuItem ftse_350_low = m_utils.CreateMenuItem("FTSE 350 _Low Yield");
                    ftseUK.Items.Add(ftse_350_low);
                    ftse_350_low.Items.Add(m_utils.CreateMenuItem("FTSE 350 _Low Yield", CreateEventHandler("ID_FTSE_350_LY"), "ID_FTSE_350_LY"));
                    ftse_350_low.Items.Add(m_utils.CreateMenuItem("FTSE 350 Low Yield Industry", CreateEventHandler("ID_FTSE_350_LY_SEC"), "ID_FTSE_350_LY_SEC"));
                    ftse_350_low.Items.Add(m_utils.CreateMenuItem("FTSE 350 Low Yield Sector", CreateEventHandler("ID_FTSE_350_LY_GRP"), "ID_FTSE_350_LY_GRP"));
                    ftse_350_low.Items.Add(m_utils.CreateMenuItem("FTSE 350 Low Yield Subsector", CreateEventHandler("ID_FTSE_350_LY_SSEC"), "ID_FTSE_350_LY_SSEC"));

                    MenuItem ftse_250 = m_utils.CreateMenuItem("FTSE _250");
                    ftseUK.Items.Add(ftse_250);
                    ftse_250.Items.Add(m_utils.CreateMenuItem("FTSE _250", CreateEventHandler("ID_FTSE_250"), "ID_FTSE_250"));
                    ftse_250.Items.Add(m_utils.CreateMenuItem("FTSE 250 Industry", CreateEventHandler("ID_FTSE_250_SEC"), "ID_FTSE_250_SEC"));
                    ftse_250.Items.Add(m_utils.CreateMenuItem("FTSE 250 Sector", CreateEventHandler("ID_FTSE_250_GRP"), "ID_FTSE_250_GRP"));
                    ftse_250.Items.Add(m_utils.CreateMenuItem("FTSE 250 Subsector", CreateEventHandler("ID_FTSE_250_SSEC"), "ID_FTSE_250_SSEC"));

                    MenuItem ftse_100 = m_utils.CreateMenuItem("FTSE _100");
                    ftseUK.Items.Add(ftse_100);
                    ftse_100.Items.Add(m_utils.CreateMenuItem("FTSE _100", CreateEventHandler("ID_FTSE_100"), "ID_FTSE_100"));
                    ftse_100.Items.Add(m_utils.CreateMenuItem("FTSE 100 Industry", CreateEventHandler("ID_FTSE_100_SEC"), "ID_FTSE_100_SEC"));
                    ftse_100.Items.Add(m_utils.CreateMenuItem("FTSE 100 Sector", CreateEventHandler("ID_FTSE_100_GRP"), "ID_FTSE_100_GRP"));
                    ftse_100.Items.Add(m_utils.CreateMenuItem("FTSE 100 Subsector", CreateEventHandler("ID_FTSE_100_SSEC"), "ID_FTSE_100_SSEC"));

                    MenuItem ftse_smll = m_utils.CreateMenuItem("FTSE Small _Cap");
                    ftseUK.Items.Add(ftse_smll);
                    ftse_smll.Items.Add(m_utils.CreateMenuItem("FTSE Small _Cap", CreateEventHandler("ID_FTSE_SMLL"), "ID_FTSE_SMLL"));
                    ftse_smll.Items.Add(m_utils.CreateMenuItem("FTSE Small Cap Industry", CreateEventHandler("ID_FTSE_SMLL_SEC"), "ID_FTSE_SMLL_SEC"));
                    ftse_smll.Items.Add(m_utils.CreateMenuItem("FTSE Small Cap Sector", CreateEventHandler("ID_FTSE_SMLL_GRP"), "ID_FTSE_SMLL_GRP"));
                    ftse_smll.Items.Add(m_utils.CreateMenuItem("FTSE Small Cap Subsector", CreateEventHandler("ID_FTSE_SMLL_SSEC"), "ID_FTSE_SMLL_SSEC"));
                }
                else if(m_bFTUK1Access)
                {
                    // Given the outer test, this branch runs only when FTUK1 is set and FTUK2 is
                    // not. It builds the same six groups in the same order but with fewer leaves:
                    // the 350 and Small Cap groups get the index and its Industry entry, the other
                    // four get only the index, giving eight leaves instead of twenty-four.
                    MenuItem ftse_350 = m_utils.CreateMenuItem("FTSE _350");
                    ftseUK.Items.Add(ftse_350);
                    ftse_350.Items.Add(m_utils.CreateMenuItem("FTSE _350", CreateEventHandler("ID_FTSE_350"), "ID_FTSE_350"));
                    ftse_350.Items.Add(m_utils.CreateMenuItem("FTSE 350 Industry", CreateEventHandler("ID_FTSE_350_SEC"), "ID_FTSE_350_SEC"));

                    MenuItem ftse_350_high = m_utils.CreateMenuItem("FTSE 350 _High Yield");
                    ftseUK.Items.Add(ftse_350_high);
                    ftse_350_high.Items.Add(m_utils.CreateMenuItem("FTSE 350 _High Yield", CreateEventHandler("ID_FTSE_350_HY"), "ID_FTSE_350_HY"));

                    MenuItem ftse_350_low = m_utils.CreateMenuItem("FTSE 350 _Low Yield");
                    ftseUK.Items.Add(ftse_350_low);
                    ftse_350_low.Items.Add(m_utils.CreateMenuItem("FTSE 350 _Low Yield", CreateEventHandler("ID_FTSE_350_LY"), "ID_FTSE_350_LY"));

                    MenuItem ftse_250 = m_utils.CreateMenuItem("FTSE _250");
                    ftseUK.Items.Add(ftse_250);
                    ftse_250.Items.Add(m_utils.CreateMenuItem("FTSE _250", CreateEventHandler("ID_FTSE_250"), "ID_FTSE_250"));

                    MenuItem ftse_100 = m_utils.CreateMenuItem("FTSE _100");
                    ftseUK.Items.Add(ftse_100);
                    ftse_100.Items.Add(m_utils.CreateMenuItem("FTSE _100", CreateEventHandler("ID_FTSE_100"), "ID_FTSE_100"));

                    MenuItem ftse_smll = m_utils.CreateMenuItem("FTSE Small _Cap");
                    ftseUK.Items.Add(ftse_smll);
                    ftse_smll.Items.Add(m_utils.CreateMenuItem("FTSE Small _Cap", CreateEventHandler("ID_FTSE_SMLL"), "ID_FTSE_SMLL"));
                    ftse_smll.Items.Add(m_utils.CreateMenuItem("FTSE Small Cap Industry", CreateEventHandler("ID_FTSE_SMLL_SEC"), "ID_FTSE_SMLL_SEC"));
                }

                // All-Small and Fledgling sit outside the branch above, so they are added for
                // either flag and always come last in the FTSE UK submenu, after All-Share and
                // whichever index groups the branch added. Their "Sector" leaves use _SEC ids.
                MenuItem ftse_all_small = m_utils.CreateMenuItem("FTSE All-_Small");
                ftseUK.Items.Add(ftse_all_small);
                ftse_all_small.Items.Add(m_utils.CreateMenuItem("FTSE All-_Small", CreateEventHandler("ID_FTSE_ALL_SMALL"), "ID_FTSE_ALL_SMALL"));
                ftse_all_small.Items.Add(m_utils.CreateMenuItem("FTSE All-Small Sector", CreateEventHandler("ID_FTSE_ALL_SMALL_SEC"), "ID_FTSE_ALL_SMALL_SEC"));

                MenuItem ftse_fled = m_utils.CreateMenuItem("FTSE _Fledgling");
                ftseUK.Items.Add(ftse_fled);
                ftse_fled.Items.Add(m_utils.CreateMenuItem("FTSE _Fledgling", CreateEventHandler("ID_FTSE_FLEDGLING"), "ID_FTSE_FLEDGLING"));
                ftse_fled.Items.Add(m_utils.CreateMenuItem("FTSE Fledgling Sector", CreateEventHandler("ID_FTSE_FLEDG_SEC"), "ID_FTSE_FLEDG_SEC"));                
            }
        }

        /// <summary>
        /// Build FTSE Europe menu.
        /// </summary>
        void BuildFTSEEuropeMenu()
        {
            // Only these two flags decide whether the FTSE European menu exists;
            // m_bFTSEEurFE2Access is tested only inside, so its entries show up only when one of
            // these flags is also set.
            if (m_bFTSEEurFEMAccess || m_bFTSEEuropeanAccess)
            {
                MenuItem ftseEurope = m_utils.CreateMenuItem("FTSE _European");
                m_menu.Add(ftseEurope);

                if (m_bFTSEEuropeanAccess)
                {
                    // The top-level Country leaf depends on the European flag, unlike the Country
                    // Industry and Country Sector leaves further down, which depend on FE2.
                    ftseEurope.Items.Add(m_utils.CreateMenuItem("_Country", CreateEventHandler("ID_FTSE_EUR_CTRY"), "ID_FTSE_EUR_CTRY"));
                }

                //Region
                MenuItem region = m_utils.CreateMenuItem("_Region");
                // Region, Industry and Sector are added whenever the menu is built. Each receives
                // at least one leaf, because the outer test guarantees the European or FEM flag
                // and each submenu has leaves under both.
                ftseEurope.Items.Add(region);

                if (m_bFTSEEuropeanAccess)
                {
                    // Separate if blocks, rather than one block per flag, keep a fixed order
                    // within each submenu: Eurofirst 300, Eurozone, x Eurozone, x UK, then
                    // Euromid, with entries whose flag is false simply skipped. For example, with
                    // only FEM set, Region holds just Euromid; with European and FE2 set but not
                    // FEM, it holds the first four.
                    region.Items.Add(m_utils.CreateMenuItem("_Eurofirst 300", CreateEventHandler("ID_FTSE_EUR_300_REG"), "ID_FTSE_EUR_300_REG"));
                    region.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 Euro_zone", CreateEventHandler("ID_FTSE_EUROZONE_REG"), "ID_FTSE_EUROZONE_REG"));
                }

                if (m_bFTSEEurFE2Access)
                {
                    region.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 _x Eurozone", CreateEventHandler("ID_FTSE_X_EUROZONE_REG"), "ID_FTSE_X_EUROZONE_REG"));
                }

                if (m_bFTSEEuropeanAccess)
                {
                    region.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 x _UK", CreateEventHandler("ID_FTSE_EUR_X_UK_REG"), "ID_FTSE_EUR_X_UK_REG"));
                }

                if (m_bFTSEEurFEMAccess)
                {
                    region.Items.Add(m_utils.CreateMenuItem("Euro_mid", CreateEventHandler("ID_FTSE_EUROMID_REG"), "ID_FTSE_EUROMID_REG"));
                }

                //Industry
                MenuItem industry = m_utils.CreateMenuItem("_Industry");
                ftseEurope.Items.Add(industry);

                // Industry follows the Region pattern but begins with a Country leaf gated on FE2;
                // every leaf id in this submenu ends in _GRP.
                if (m_bFTSEEurFE2Access)
                {
                    industry.Items.Add(m_utils.CreateMenuItem("_Country Industry", CreateEventHandler("ID_FTSE_EUR_CTRY_GRP"), "ID_FTSE_EUR_CTRY_GRP"));
                }

                if (m_bFTSEEuropeanAccess)
                {
                    industry.Items.Add(m_utils.CreateMenuItem("_Eurofirst 300", CreateEventHandler("ID_FTSE_EUR_300_GRP"), "ID_FTSE_EUR_300_GRP"));
                    industry.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 Euro_zone", CreateEventHandler("ID_FTSE_EUROZONE_GRP"), "ID_FTSE_EUROZONE_GRP"));
                }

                if (m_bFTSEEurFE2Access)
                {
                    industry.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 _x Eurozone", CreateEventHandler("ID_FTSE_X_EUROZONE_GRP"), "ID_FTSE_X_EUROZONE_GRP"));
                }

                if (m_bFTSEEuropeanAccess)
                {
                    industry.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 x _UK", CreateEventHandler("ID_FTSE_EUR_X_UK_GRP"), "ID_FTSE_EUR_X_UK_GRP"));
                }

                if (m_bFTSEEurFEMAccess)
                {
                    industry.Items.Add(m_utils.CreateMenuItem("Euro_mid", CreateEventHandler("ID_FTSE_EUROMID_GRP"), "ID_FTSE_EUROMID_GRP"));
                }

                // Sector
                MenuItem sector = m_utils.CreateMenuItem("_Sector");
                ftseEurope.Items.Add(sector);

                // Same flags and order as Industry; only the labels and the _SEC id suffix differ,
                // so a change to one of these three submenus usually needs the matching change in
                // the other two.
                if (m_bFTSEEurFE2Access)
                {
                    sector.Items.Add(m_utils.CreateMenuItem("_Country Sector", CreateEventHandler("ID_FTSE_EUR_CTRY_SEC"), "ID_FTSE_EUR_CTRY_SEC"));
                }

                if (m_bFTSEEuropeanAccess)
                {
                    sector.Items.Add(m_utils.CreateMenuItem("_Eurofirst 300", CreateEventHandler("ID_FTSE_EUR_300_SEC"), "ID_FTSE_EUR_300_SEC"));
                    sector.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 Euro_zone", CreateEventHandler("ID_FTSE_EUROZONE_SEC"), "ID_FTSE_EUROZONE_SEC"));
                }

                if (m_bFTSEEurFE2Access)
                {
                    sector.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 _x Eurozone", CreateEventHandler("ID_FTSE_X_EUROZONE_SEC"), "ID_FTSE_X_EUROZONE_SEC"));
                }

                if (m_bFTSEEuropeanAccess)
                {
                    sector.Items.Add(m_utils.CreateMenuItem("Eurofirst 300 x _UK", CreateEventHandler("ID_FTSE_EUR_X_UK_SEC"), "ID_FTSE_EUR_X_UK_SEC"));
                }

                if (m_bFTSEEurFEMAccess)
                {
                    sector.Items.Add(m_utils.CreateMenuItem("Euro_mid", CreateEventHandler("ID_FTSE_EUROMID_SEC"), "ID_FTSE_EUROMID_SEC"));
                }
            }
        }

        /// <summary>
        /// Build FTSE JSE Africa menu.
        /// </summary>
        void BuildFTSEJSEAfricaMenu()
        {
            // The JSE Africa entry is built only with this flag; it has a single child submenu,
            // Namibia Overall, holding the index and its two breakdowns.
            if (m_bFTSEJSEAccess)
            {
                MenuItem ftseNamibia = m_utils.CreateMenuItem("FTSE _JSE Africa");
                m_menu.Add(ftseNamibia);

                MenuItem namibiaOverall = m_utils.CreateMenuItem("_Namibia Overall");
                ftseNamibia.Items.Add(namibiaOverall);
                // Unlike the UK groups, here "Industry" pairs with the _GRP id and "Sector" with
                // _SEC.
                namibiaOverall.Items.Add(m_utils.CreateMenuItem("_Namibia Overall", CreateEventHandler("ID_FTSE_NAMIBIA"), "ID_FTSE_NAMIBIA"));
                namibiaOverall.Items.Add(m_utils.CreateMenuItem("Namibia Overall _Industry", CreateEventHandler("ID_FTSE_NAMIBIA_GRP"), "ID_FTSE_NAMIBIA_GRP"));
                namibiaOverall.Items.Add(m_utils.CreateMenuItem("Namibia Overall _Sector", CreateEventHandler("ID_FTSE_NAMIBIA_SEC"), "ID_FTSE_NAMIBIA_SEC"));
            }
        }

        /// <summary>
        /// Build FTSE Xinhua menu.
        /// </summary>
        void BuildFTSEXinhuaMenu()
        {
            // Xinhua leaves hang directly off the top-level item, with no intermediate submenu, so
            // this entry is one level shallower than the UK and JSE Africa menus.
            if (m_bFTSEXinhuaAccess)
            {
                MenuItem ftseXinhua = m_utils.CreateMenuItem("FTSE _Xinhua");
                m_menu.Add(ftseXinhua);
                ftseXinhua.Items.Add(m_utils.CreateMenuItem("_Xinhua 600", CreateEventHandler("ID_FTSE_XINHUA"), "ID_FTSE_XINHUA"));
                ftseXinhua.Items.Add(m_utils.CreateMenuItem("Xinhua 600 _Industry", CreateEventHandler("ID_FTSE_XINHUA_GRP"), "ID_FTSE_XINHUA_GRP"));
                ftseXinhua.Items.Add(m_utils.CreateMenuItem("Xinhua 600 _Sector", CreateEventHandler("ID_FTSE_XINHUA_SEC"), "ID_FTSE_XINHUA_SEC"));
            }
        }

        /// <summary>
        /// Build S&amp;P menu.
        /// </summary>
        void BuildSnPMenu()
        {
            // No access flag is checked, so the S&P entry is added on every call. The ampersand is
            // written doubled here and in the leaves below and passed to m_utils.CreateMenuItem as
            // written.
            MenuItem SnP = m_utils.CreateMenuItem("_S&&P");
            m_menu.Add(SnP);

            // S&P -> Sector
            MenuItem Sector = m_utils.CreateMenuItem("_Sector");
            // The four category submenus (Sector, Industry Group, Industry, Sub-Industry) each
            // list the same four indices under identical labels, so only the id tells the leaves
            // apart: a prefix (SP50, SPMC, SMLK, SRXK) joined to the category suffix (_SEC, _INDG,
            // _IND, _SUBIND). For example, the MidCap leaf under Industry Group is ID_SPMC_INDG.
            SnP.Items.Add(Sector);
            Sector.Items.Add(m_utils.CreateMenuItem("S&&P _500", CreateEventHandler("ID_SP50_SEC"), "ID_SP50_SEC"));
            Sector.Items.Add(m_utils.CreateMenuItem("S&&P _MidCap", CreateEventHandler("ID_SPMC_SEC"), "ID_SPMC_SEC"));
            Sector.Items.Add(m_utils.CreateMenuItem("S&&P _SmallCap", CreateEventHandler("ID_SMLK_SEC"), "ID_SMLK_SEC"));
            Sector.Items.Add(m_utils.CreateMenuItem("S&&P S_uperComposite", CreateEventHandler("ID_SRXK_SEC"), "ID_SRXK_SEC"));

            // S&P -> Industry Group
            MenuItem IndustryGroup = m_utils.CreateMenuItem("_Industry Group");
            SnP.Items.Add(IndustryGroup);
            IndustryGroup.Items.Add(m_utils.CreateMenuItem("S&&P _500", CreateEventHandler("ID_SP50_INDG"), "ID_SP50_INDG"));
            IndustryGroup.Items.Add(m_utils.CreateMenuItem("S&&P _MidCap", CreateEventHandler("ID_SPMC_INDG"), "ID_SPMC_INDG"));
            IndustryGroup.Items.Add(m_utils.CreateMenuItem("S&&P _SmallCap", CreateEventHandler("ID_SMLK_INDG"), "ID_SMLK_INDG"));
            IndustryGroup.Items.Add(m_utils.CreateMenuItem("S&&P S_uperComposite", CreateEventHandler("ID_SRXK_INDG"), "ID_SRXK_INDG"));

            // S&P -> Industry
            MenuItem Industry = m_utils.CreateMenuItem("I_ndustry");
            // Each category label puts its underscore before a different letter (S, I, n, b), so
            // no two of the four siblings share one.
            SnP.Items.Add(Industry);
            Industry.Items.Add(m_utils.CreateMenuItem("S&&P _500", CreateEventHandler("ID_SP50_IND"), "ID_SP50_IND"));
            Industry.Items.Add(m_utils.CreateMenuItem("S&&P _MidCap", CreateEventHandler("ID_SPMC_IND"), "ID_SPMC_IND"));
            Industry.Items.Add(m_utils.CreateMenuItem("S&&P _SmallCap", CreateEventHandler("ID_SMLK_IND"), "ID_SMLK_IND"));
            Industry.Items.Add(m_utils.CreateMenuItem("S&&P S_uperComposite", CreateEventHandler("ID_SRXK_IND"), "ID_SRXK_IND"));

            // S&P -> Sub-Industry
            MenuItem SubIndustry = m_utils.CreateMenuItem("Su_b-Industry");
            SnP.Items.Add(SubIndustry);
            SubIndustry.Items.Add(m_utils.CreateMenuItem("S&&P _500", CreateEventHandler("ID_SP50_SUBIND"), "ID_SP50_SUBIND"));
            SubIndustry.Items.Add(m_utils.CreateMenuItem("S&&P _MidCap", CreateEventHandler("ID_SPMC_SUBIND"), "ID_SPMC_SUBIND"));
            SubIndustry.Items.Add(m_utils.CreateMenuItem("S&&P _SmallCap", CreateEventHandler("ID_SMLK_SUBIND"), "ID_SMLK_SUBIND"));
            SubIndustry.Items.Add(m_utils.CreateMenuItem("S&&P S_uperComposite", CreateEventHandler("ID_SRXK_SUBIND"), "ID_SRXK_SUBIND"));
        }

        /// <summary>
        /// Build S&amp;P ASX menu.
        /// </summary>
        void BuildSnPASXMenu()
        {
            // S&P ASX is built only with this flag and is flat: six leaves directly under the
            // top-level item, the 200 and 300 indices each followed by Sector and Ind Group
            // entries.
            if (m_bSPASXAccess)
            {
                MenuItem SnPASX = m_utils.CreateMenuItem("S&&P ASX");
                m_menu.Add(SnPASX);
                // Unlike the other menus in this class, these labels contain no underscore.
                SnPASX.Items.Add(m_utils.CreateMenuItem("ASX 200", CreateEventHandler("ID_ASX_200"), "ID_ASX_200"));
                SnPASX.Items.Add(m_utils.CreateMenuItem("ASX 200 Sector", CreateEventHandler("ID_ASX_200_SEC"), "ID_ASX_200_SEC"));
                SnPASX.Items.Add(m_utils.CreateMenuItem("ASX 200 Ind Group", CreateEventHandler("ID_ASX_200_IG"), "ID_ASX_200_IG"));
                SnPASX.Items.Add(m_utils.CreateMenuItem("ASX 300", CreateEventHandler("ID_ASX_300"), "ID_ASX_300"));
                SnPASX.Items.Add(m_utils.CreateMenuItem("ASX 300 Sector", CreateEventHandler("ID_ASX_300_SEC"), "ID_ASX_300_SEC"));
                SnPASX.Items.Add(m_utils.CreateMenuItem("ASX 300 Ind Group", CreateEventHandler("ID_ASX_300_IG"), "ID_ASX_300_IG"));
            }
        }
    }
}
