/*
 * Builds part of a WPF menu tree from per-user entitlements: each of the six private methods
 * checks an access flag or HasCode results and, if allowed, appends one top-level MenuItem to the
 * shared m_menu collection, then nests submenus and leaves under it. Parent items are created with
 * a null handler and an empty ID, so they only group. Leaf items get a handler from
 * CreateEventHandler and, in most rows, the same ID string, which is how a chosen row is told
 * apart later. None of the methods reads anything another one writes except m_menu, so their
 * top-level entries appear in whatever order the caller invokes them.
 */
using System.Windows.Controls;

using Microsoft.Win32;

using SyneTia;


namespace SyneTia
{
    namespace BenchmarkMenu
    {
        partial class BenchmarkLookupMenu
        {
            /// <summary>
            /// Produces one of three layouts for the US equity entry. With full access: an optional
            /// Headline submenu plus Sector, Industry Group and Industry. With only the cap flag: a
            /// flat list of the five size rows. With neither flag: nothing, and m_menu is left
            /// unchanged.
            /// </summary>
            private void BuildMSCIUSMenu()
            {
                // The full-access branch is tested first, so when both flags are true the flat
                // layout below is never built and the size rows appear once, under Headline.
                if (true == m_bMSCIUSAccess)
                {
                    MenuItem mscius = m_utils.CreateMenuItem("MSCI _US Equity", null, "");
                    m_menu.Add(mscius);

                    // Declared outside the nested check but only assigned and used inside it, so
                    // with the cap flag false it stays unassigned and the entry begins with
                    // Sector.
                    MenuItem mscius_cap;
                    // Headline rows need the cap flag as well as full access; full access alone
                    // still gives Sector, Industry Group and Industry but no Headline submenu.
                    if (true == m_bMSCIUSCapAccess)
                    {
                        mscius_cap = m_utils.CreateMenuItem("_Headline", null, "");
                        mscius.Items.Add(mscius_cap);
                        // The handler and the stored ID come from the same string, so changing one
                        // without the other would make a row fire one ID while carrying another.
                        mscius_cap.Items.Add(m_utils.CreateMenuItem("_Large Cap", CreateEventHandler("ID_MSCI_US_LC"), "ID_MSCI_US_LC"));
                        mscius_cap.Items.Add(m_utils.CreateMenuItem("_Mid Cap", CreateEventHandler("ID_MSCI_US_MC"), "ID_MSCI_US_MC"));
                        mscius_cap.Items.Add(m_utils.CreateMenuItem("_Small Cap", CreateEventHandler("ID_MSCI_US_SC"), "ID_MSCI_US_SC"));
                        mscius_cap.Items.Add(m_utils.CreateMenuItem("_Prime", CreateEventHandler("ID_MSCI_US_PRIME"), "ID_MSCI_US_PRIME"));
                        mscius_cap.Items.Add(m_utils.CreateMenuItem("_Investable", CreateEventHandler("ID_MSCI_US_INV"), "ID_MSCI_US_INV"));
                    }

                    // Sector, Industry Group and Industry are added unconditionally within this
                    // branch, always in this order after Headline.
                    MenuItem mscius_sect = m_utils.CreateMenuItem("_Sector", null, "");
                    mscius.Items.Add(mscius_sect);
                    // Each submenu has its own ID set for the same five size labels. For example,
                    // "Large Cap" yields ID_MSCI_US_LC under Headline, ID_MSCI_US_LCS here,
                    // ID_MSCI_US_LCIG under Industry Group and ID_MSCI_US_LCI under Industry.
                    mscius_sect.Items.Add(m_utils.CreateMenuItem("_Large Cap", CreateEventHandler("ID_MSCI_US_LCS"), "ID_MSCI_US_LCS"));
                    mscius_sect.Items.Add(m_utils.CreateMenuItem("_Mid Cap", CreateEventHandler("ID_MSCI_US_MCS"), "ID_MSCI_US_MCS"));
                    mscius_sect.Items.Add(m_utils.CreateMenuItem("_Small Cap", CreateEventHandler("ID_MSCI_US_SCS"), "ID_MSCI_US_SCS"));
                    mscius_sect.Items.Add(m_utils.CreateMenuItem("_Prime", CreateEventHandler("ID_MSCI_US_PS"), "ID_MSCI_US_PS"));
                    mscius_sect.Items.Add(m_utils.CreateMenuItem("_Investable", CreateEventHandler("ID_MSCI_US_IS"), "ID_MSCI_US_IS"));

                    // Same five labels as Sector, but IDs end in IG, e.g. ID_MSCI_US_PIG for
                    // Prime.
                    MenuItem mscius_ig = m_utils.CreateMenuItem("Industry _Group", null, "");
                    mscius.Items.Add(mscius_ig);
                    mscius_ig.Items.Add(m_utils.CreateMenuItem("_Large Cap", CreateEventHandler("ID_MSCI_US_LCIG"), "ID_MSCI_US_LCIG"));
                    mscius_ig.Items.Add(m_utils.CreateMenuItem("_Mid Cap", CreateEventHandler("ID_MSCI_US_MCIG"), "ID_MSCI_US_MCIG"));
                    mscius_ig.Items.Add(m_utils.CreateMenuItem("_Small Cap", CreateEventHandler("ID_MSCI_US_SCIG"), "ID_MSCI_US_SCIG"));
                    mscius_ig.Items.Add(m_utils.CreateMenuItem("_Prime", CreateEventHandler("ID_MSCI_US_PIG"), "ID_MSCI_US_PIG"));
                    mscius_ig.Items.Add(m_utils.CreateMenuItem("_Investable", CreateEventHandler("ID_MSCI_US_IIG"), "ID_MSCI_US_IIG"));

                    // Last submenu of the full layout; its IDs drop the extra suffix letter, e.g.
                    // ID_MSCI_US_II for Investable.
                    MenuItem mscius_ind = m_utils.CreateMenuItem("_Industry", null, "");
                    mscius.Items.Add(mscius_ind);
                    mscius_ind.Items.Add(m_utils.CreateMenuItem("_Large Cap", CreateEventHandler("ID_MSCI_US_LCI"), "ID_MSCI_US_LCI"));
                    mscius_ind.Items.Add(m_utils.CreateMenuItem("_Mid Cap", CreateEventHandler("ID_MSCI_US_MCI"), "ID_MSCI_US_MCI"));
                    mscius_ind.Items.Add(m_utils.CreateMenuItem("_Small Cap", CreateEventHandler("ID_MSCI_US_SCI"), "ID_MSCI_US_SCI"));
                    mscius_ind.Items.Add(m_utils.CreateMenuItem("_Prime", CreateEventHandler("ID_MSCI_US_PI"), "ID_MSCI_US_PI"));
                    mscius_ind.Items.Add(m_utils.CreateMenuItem("_Investable", CreateEventHandler("ID_MSCI_US_II"), "ID_MSCI_US_II"));
                }
                else if (true == m_bMSCIUSCapAccess)
                {
                    // Uses the same top-level label as the full branch, so the user sees one entry
                    // under the same name whichever layout applies.
                    MenuItem mscius_cap = m_utils.CreateMenuItem("MSCI _US Equity", null, "");
                    m_menu.Add(mscius_cap);
                    // Reuses the Headline IDs (ID_MSCI_US_LC through ID_MSCI_US_INV), so the
                    // handler side receives the same five IDs whether the rows sit under Headline
                    // or directly under the entry.
                    mscius_cap.Items.Add(m_utils.CreateMenuItem("_Large Cap", CreateEventHandler("ID_MSCI_US_LC"), "ID_MSCI_US_LC"));
                    mscius_cap.Items.Add(m_utils.CreateMenuItem("_Mid Cap", CreateEventHandler("ID_MSCI_US_MC"), "ID_MSCI_US_MC"));
                    mscius_cap.Items.Add(m_utils.CreateMenuItem("_Small Cap", CreateEventHandler("ID_MSCI_US_SC"), "ID_MSCI_US_SC"));
                    mscius_cap.Items.Add(m_utils.CreateMenuItem("_Prime", CreateEventHandler("ID_MSCI_US_PRIME"), "ID_MSCI_US_PRIME"));
                    mscius_cap.Items.Add(m_utils.CreateMenuItem("_Investable", CreateEventHandler("ID_MSCI_US_INV"), "ID_MSCI_US_INV"));
                }
            }
            /// <summary>
            /// Driven by HasCode lookups rather than a stored flag, and each code is queried twice:
            /// once in the combined check and once for its own submenu.
            /// </summary>
            private void BuildHSBCSmallEuroMenu()
            {
                // Outer gate: without this code the method adds nothing, whatever other codes are
                // present.
                if (m_utils.HasCode("00HBD"))
                {
                    // Requires at least one of the three submenu codes. So with only the outer
                    // code present, no entry is created at all, not even the Country row that
                    // would otherwise stand alone.
                    if (m_utils.HasCode("00HS1") || m_utils.HasCode("00HS2") || m_utils.HasCode("00HB4"))
                    {
                        // The top-level entry is added to m_menu before its children are filled
                        // in; the children are added to its Items afterwards.
                        MenuItem hsbc = m_utils.CreateMenuItem("HS_BC Smaller European", null, "");
                        m_menu.Add(hsbc);

                        // Country is the only leaf added for every user who passes both checks,
                        // and it always comes first.
                        hsbc.Items.Add(m_utils.CreateMenuItem("_Country", CreateEventHandler("ID_HSBC_COUNTRY"), "ID_HSBC_COUNTRY"));
                        // Region submenu; absent when this code is missing, and the remaining
                        // submenus keep their relative order. Example: with codes 00HBD and 00HS2
                        // only, the entry holds Country then Group.
                        if (m_utils.HasCode("00HS1"))
                        {
                            MenuItem hsbc_HS1 = m_utils.CreateMenuItem("_Region", null, "");
                            hsbc.Items.Add(hsbc_HS1);
                            // All three submenus offer the same three labels; only the ID suffix
                            // (_REG, _GRP, _SEC) tells them apart.
                            hsbc_HS1.Items.Add(m_utils.CreateMenuItem("Smaller Europe", CreateEventHandler("ID_HSBC_EUROPE_REG"), "ID_HSBC_EUROPE_REG"));
                            hsbc_HS1.Items.Add(m_utils.CreateMenuItem("Smaller Euroland", CreateEventHandler("ID_HSBC_EUROLAND_REG"), "ID_HSBC_EUROLAND_REG"));
                            hsbc_HS1.Items.Add(m_utils.CreateMenuItem("Smaller Europe x UK", CreateEventHandler("ID_HSBC_EUR_EX_UK_REG"), "ID_HSBC_EUR_EX_UK_REG"));
                        }
                        // Group submenu, checked independently of Region, so any combination of
                        // the three submenus can appear.
                        if (m_utils.HasCode("00HS2"))
                        {
                            MenuItem hsbc_HS2 = m_utils.CreateMenuItem("_Group", null, "");
                            hsbc.Items.Add(hsbc_HS2);
                            hsbc_HS2.Items.Add(m_utils.CreateMenuItem("Smaller Europe", CreateEventHandler("ID_HSBC_EUROPE_GRP"), "ID_HSBC_EUROPE_GRP"));
                            hsbc_HS2.Items.Add(m_utils.CreateMenuItem("Smaller Euroland", CreateEventHandler("ID_HSBC_EUROLAND_GRP"), "ID_HSBC_EUROLAND_GRP"));
                            hsbc_HS2.Items.Add(m_utils.CreateMenuItem("Smaller Europe x UK", CreateEventHandler("ID_HSBC_EUR_EX_UK_GRP"), "ID_HSBC_EUR_EX_UK_GRP"));
                        }

                        // Sector submenu, the last child when present.
                        if (m_utils.HasCode("00HB4"))
                        {
                            MenuItem hsbc_HB4 = m_utils.CreateMenuItem("_Sector", null, "");
                            hsbc.Items.Add(hsbc_HB4);
                            hsbc_HB4.Items.Add(m_utils.CreateMenuItem("Smaller Europe", CreateEventHandler("ID_HSBC_EUROPE_SEC"), "ID_HSBC_EUROPE_SEC"));
                            hsbc_HB4.Items.Add(m_utils.CreateMenuItem("Smaller Euroland", CreateEventHandler("ID_HSBC_EUROLAND_SEC"), "ID_HSBC_EUROLAND_SEC"));
                            hsbc_HB4.Items.Add(m_utils.CreateMenuItem("Smaller Europe x UK", CreateEventHandler("ID_HSBC_EUR_EX_UK_SEC"), "ID_HSBC_EUR_EX_UK_SEC"));
                        }
                    }
                }
            }
            /// <summary>
            /// Builds the entry in a fixed shape when the flag is set: a Country leaf, then Region
            /// with 6 leaves, Industry with 7 and Sector with 7. When the flag is false, nothing is
            /// added.
            /// </summary>
            private void BuildFTSEGlobalAllCapMenu()
            {
                if (true == m_bFTGAllCapAccess)
                {
                    // The underscore in labels is part of the string passed to CreateMenuItem;
                    // when such a string becomes a WPF Header, the character after the underscore
                    // is the access key.
                    MenuItem ftac = m_utils.CreateMenuItem("FTSE Global _All Cap", null, "");
                    m_menu.Add(ftac);

                    // The Country leaf sits directly on the top item, not in a submenu, and comes
                    // before the three submenus.
                    ftac.Items.Add(m_utils.CreateMenuItem("_Country", CreateEventHandler("ID_FTAC_COUNTRY"), "ID_FTAC_COUNTRY"));
                    MenuItem ftac_region = m_utils.CreateMenuItem("_Region", null, "");
                    ftac.Items.Add(ftac_region);
                    // The "Global All Cap" rows use the ID_FTGAC_ prefix, while the other regional
                    // rows use ID_FTAC_. Any code matching these IDs has to handle both prefixes.
                    ftac_region.Items.Add(m_utils.CreateMenuItem("Global All Cap", CreateEventHandler("ID_FTGAC_REG"), "ID_FTGAC_REG"));
                    ftac_region.Items.Add(m_utils.CreateMenuItem("All Cap Asia Pacific", CreateEventHandler("ID_FTAC_AP_REG"), "ID_FTAC_AP_REG"));
                    ftac_region.Items.Add(m_utils.CreateMenuItem("All Cap Asia Pacific x JP", CreateEventHandler("ID_FTAC_AP_X_JP_REG"), "ID_FTAC_AP_X_JP_REG"));
                    ftac_region.Items.Add(m_utils.CreateMenuItem("All Cap Emerging", CreateEventHandler("ID_FTAC_EMERG_REG"), "ID_FTAC_EMERG_REG"));
                    ftac_region.Items.Add(m_utils.CreateMenuItem("All Cap Europe", CreateEventHandler("ID_FTAC_EUR_REG"), "ID_FTAC_EUR_REG"));
                    ftac_region.Items.Add(m_utils.CreateMenuItem("All Cap North Americas", CreateEventHandler("ID_FTAC_NAMERICA_REG"), "ID_FTAC_NAMERICA_REG"));

                    // Labelled Industry, but its leaf IDs end in _GRP, not _IND. Handlers must
                    // match the suffix, not the label.
                    MenuItem ftac_group = m_utils.CreateMenuItem("_Industry", null, "");
                    ftac.Items.Add(ftac_group);
                    // Industry and Sector each start with a country-level row that Region lacks,
                    // which is why they hold 7 leaves to Region's 6.
                    ftac_group.Items.Add(m_utils.CreateMenuItem("Country Industry", CreateEventHandler("ID_FTAC_COUNTRY_GRP"), "ID_FTAC_COUNTRY_GRP"));
                    ftac_group.Items.Add(m_utils.CreateMenuItem("Global All Cap", CreateEventHandler("ID_FTGAC_GRP"), "ID_FTGAC_GRP"));
                    ftac_group.Items.Add(m_utils.CreateMenuItem("All Cap Asia Pacific", CreateEventHandler("ID_FTAC_AP_GRP"), "ID_FTAC_AP_GRP"));
                    ftac_group.Items.Add(m_utils.CreateMenuItem("All Cap Asia Pacific x JP", CreateEventHandler("ID_FTAC_AP_X_JP_GRP"), "ID_FTAC_AP_X_JP_GRP"));
                    ftac_group.Items.Add(m_utils.CreateMenuItem("All Cap Emerging", CreateEventHandler("ID_FTAC_EMERG_GRP"), "ID_FTAC_EMERG_GRP"));
                    ftac_group.Items.Add(m_utils.CreateMenuItem("All Cap Europe", CreateEventHandler("ID_FTAC_EUR_GRP"), "ID_FTAC_EUR_GRP"));
                    ftac_group.Items.Add(m_utils.CreateMenuItem("All Cap North Americas", CreateEventHandler("ID_FTAC_NAMERICA_GRP"), "ID_FTAC_NAMERICA_GRP"));

                    // Mirrors the Industry submenu row for row, with _SEC in place of _GRP in
                    // every ID.
                    MenuItem ftac_sector = m_utils.CreateMenuItem("_Sector", null, "");
                    ftac.Items.Add(ftac_sector);
                    ftac_sector.Items.Add(m_utils.CreateMenuItem("Country Sector", CreateEventHandler("ID_FTAC_COUNTRY_SEC"), "ID_FTAC_COUNTRY_SEC"));
                    ftac_sector.Items.Add(m_utils.CreateMenuItem("Global All Cap", CreateEventHandler("ID_FTGAC_SEC"), "ID_FTGAC_SEC"));
                    ftac_sector.Items.Add(m_utils.CreateMenuItem("All Cap Asia Pacific", CreateEventHandler("ID_FTAC_AP_SEC"), "ID_FTAC_AP_SEC"));
                    ftac_sector.Items.Add(m_utils.CreateMenuItem("All Cap Asia Pacific x JP", CreateEventHandler("ID_FTAC_AP_X_JP_SEC"), "ID_FTAC_AP_X_JP_SEC"));
                    ftac_sector.Items.Add(m_utils.CreateMenuItem("All Cap Emerging", CreateEventHandler("ID_FTAC_EMERG_SEC"), "ID_FTAC_EMERG_SEC"));
                    ftac_sector.Items.Add(m_utils.CreateMenuItem("All Cap Europe", CreateEventHandler("ID_FTAC_EUR_SEC"), "ID_FTAC_EUR_SEC"));
                    ftac_sector.Items.Add(m_utils.CreateMenuItem("All Cap North Americas", CreateEventHandler("ID_FTAC_NAMERICA_SEC"), "ID_FTAC_NAMERICA_SEC"));
                }
            }
            /// <summary>
            /// Same shape as the all-cap builder, but under its own flag and with the ID_FTSC_ and
            /// ID_FTGSC_ prefixes. It gives 1 Country leaf, 6 Region leaves, 7 Industry and 7
            /// Sector.
            /// </summary>
            private void BuildFTSEGlobalSmallCapMenu()
            {
                if (true == m_bFTGSmallCapAccess)
                {
                    MenuItem ftsc = m_utils.CreateMenuItem("FTSE Global _Small Cap", null, "");
                    m_menu.Add(ftsc);

                    // Country leaf first, directly on the top item, as in the other FTSE-style
                    // builders.
                    ftsc.Items.Add(m_utils.CreateMenuItem("_Country", CreateEventHandler("ID_FTSC_COUNTRY"), "ID_FTSC_COUNTRY"));

                    MenuItem ftsc_region = m_utils.CreateMenuItem("_Region", null, "");
                    ftsc.Items.Add(ftsc_region);
                    // The regional list ends with "Europe x UK" where the all-cap list ends with
                    // "North Americas", so the two builders cannot share one row table without
                    // that difference.
                    ftsc_region.Items.Add(m_utils.CreateMenuItem("Global Small Cap", CreateEventHandler("ID_FTGSC_REG"), "ID_FTGSC_REG"));
                    ftsc_region.Items.Add(m_utils.CreateMenuItem("Small Cap Asia Pacific", CreateEventHandler("ID_FTSC_AP_REG"), "ID_FTSC_AP_REG"));
                    ftsc_region.Items.Add(m_utils.CreateMenuItem("Small Cap Asia Pacific x JP", CreateEventHandler("ID_FTSC_AP_X_JP_REG"), "ID_FTSC_AP_X_JP_REG"));
                    ftsc_region.Items.Add(m_utils.CreateMenuItem("Small Cap Emerging", CreateEventHandler("ID_FTSC_EMERG_REG"), "ID_FTSC_EMERG_REG"));
                    ftsc_region.Items.Add(m_utils.CreateMenuItem("Small Cap Europe", CreateEventHandler("ID_FTSC_EUR_REG"), "ID_FTSC_EUR_REG"));
                    ftsc_region.Items.Add(m_utils.CreateMenuItem("Small Cap Europe x UK", CreateEventHandler("ID_FTSC_EUR_X_UK_REG"), "ID_FTSC_EUR_X_UK_REG"));

                    // Labelled Industry but keyed with _GRP, like the all-cap builder.
                    MenuItem ftsc_group = m_utils.CreateMenuItem("_Industry", null, "");
                    ftsc.Items.Add(ftsc_group);
                    // Country-level row leads, followed by the same six regional rows as Region,
                    // each with a _GRP suffix.
                    ftsc_group.Items.Add(m_utils.CreateMenuItem("Country Industry", CreateEventHandler("ID_FTSC_COUNTRY_GRP"), "ID_FTSC_COUNTRY_GRP"));
                    ftsc_group.Items.Add(m_utils.CreateMenuItem("Global Small Cap", CreateEventHandler("ID_FTGSC_GRP"), "ID_FTGSC_GRP"));
                    ftsc_group.Items.Add(m_utils.CreateMenuItem("Small Cap Asia Pacific", CreateEventHandler("ID_FTSC_AP_GRP"), "ID_FTSC_AP_GRP"));
                    ftsc_group.Items.Add(m_utils.CreateMenuItem("Small Cap Asia Pacific x JP", CreateEventHandler("ID_FTSC_AP_X_JP_GRP"), "ID_FTSC_AP_X_JP_GRP"));
                    ftsc_group.Items.Add(m_utils.CreateMenuItem("Small Cap Emerging", CreateEventHandler("ID_FTSC_EMERG_GRP"), "ID_FTSC_EMERG_GRP"));
                    ftsc_group.Items.Add(m_utils.CreateMenuItem("Small Cap Europe", CreateEventHandler("ID_FTSC_EUR_GRP"), "ID_FTSC_EUR_GRP"));
                    ftsc_group.Items.Add(m_utils.CreateMenuItem("Small Cap Europe x UK", CreateEventHandler("ID_FTSC_EUR_X_UK_GRP"), "ID_FTSC_EUR_X_UK_GRP"));

                    // Sector mirrors Industry row for row, only swapping _GRP for _SEC.
                    MenuItem ftsc_sector = m_utils.CreateMenuItem("_Sector", null, "");
                    ftsc.Items.Add(ftsc_sector);
                    ftsc_sector.Items.Add(m_utils.CreateMenuItem("Country Sector", CreateEventHandler("ID_FTSC_COUNTRY_SEC"), "ID_FTSC_COUNTRY_SEC"));
                    ftsc_sector.Items.Add(m_utils.CreateMenuItem("Global Small Cap", CreateEventHandler("ID_FTGSC_SEC"), "ID_FTGSC_SEC"));
                    ftsc_sector.Items.Add(m_utils.CreateMenuItem("Small Cap Asia Pacific", CreateEventHandler("ID_FTSC_AP_SEC"), "ID_FTSC_AP_SEC"));
                    ftsc_sector.Items.Add(m_utils.CreateMenuItem("Small Cap Asia Pacific x JP", CreateEventHandler("ID_FTSC_AP_X_JP_SEC"), "ID_FTSC_AP_X_JP_SEC"));
                    ftsc_sector.Items.Add(m_utils.CreateMenuItem("Small Cap Emerging", CreateEventHandler("ID_FTSC_EMERG_SEC"), "ID_FTSC_EMERG_SEC"));
                    ftsc_sector.Items.Add(m_utils.CreateMenuItem("Small Cap Europe", CreateEventHandler("ID_FTSC_EUR_SEC"), "ID_FTSC_EUR_SEC"));
                    ftsc_sector.Items.Add(m_utils.CreateMenuItem("Small Cap Europe x UK", CreateEventHandler("ID_FTSC_EUR_X_UK_SEC"), "ID_FTSC_EUR_X_UK_SEC"));
                }
            }
            /// <summary>
            /// Builds the largest fixed tree here when the flag is set: 1 Country leaf, 7 Region
            /// leaves, 8 Industry and 8 Sector, for 24 leaves in all. Otherwise it adds nothing.
            /// </summary>
            private void BuildFTSEAllWorldMenu()
            {
                if (true == m_bFTAWAccess)
                {
                    // Each sibling within a submenu carries a different underscored letter. For
                    // example, Region uses A, m, i, J, E, U and N across its seven rows.
                    MenuItem ftaw = m_utils.CreateMenuItem("FTSE _All World", null, "");
                    m_menu.Add(ftaw);

                    ftaw.Items.Add(m_utils.CreateMenuItem("_Country", CreateEventHandler("ID_FTAW_COUNTRY"), ""));
                    MenuItem ftaw_region = m_utils.CreateMenuItem("_Region", null, "");
                    ftaw.Items.Add(ftaw_region);
                    // The same regional labels repeat under Region, Industry and Sector. Only the
                    // ID suffix (_REG, _GRP, _SEC) makes a row unique, e.g. ID_FTAW_NORDIC_REG vs
                    // ID_FTAW_NORDIC_SEC.
                    ftaw_region.Items.Add(m_utils.CreateMenuItem("FTSE _All-World", CreateEventHandler("ID_FTAW_REG"), "ID_FTAW_REG"));
                    ftaw_region.Items.Add(m_utils.CreateMenuItem("FTSE All-World E_merging", CreateEventHandler("ID_FTAW_EMERGING_REG"), "ID_FTAW_EMERGING_REG"));
                    ftaw_region.Items.Add(m_utils.CreateMenuItem("FTSE All-World As_ia Pacific", CreateEventHandler("ID_FTAW_ASIA_PAC_REG"), "ID_FTAW_ASIA_PAC_REG"));
                    ftaw_region.Items.Add(m_utils.CreateMenuItem("FTSE All-World Asia Pacific x _JP", CreateEventHandler("ID_FTAW_ASIA_PAC_EX_JP_REG"), "ID_FTAW_ASIA_PAC_EX_JP_REG"));
                    ftaw_region.Items.Add(m_utils.CreateMenuItem("FTSE All-World _Europe", CreateEventHandler("ID_FTAW_EUR_REG"), "ID_FTAW_EUR_REG"));
                    ftaw_region.Items.Add(m_utils.CreateMenuItem("FTSE All-World Europe x _UK", CreateEventHandler("ID_FTAW_EUR_EX_UK_REG"), "ID_FTAW_EUR_EX_UK_REG"));
                    ftaw_region.Items.Add(m_utils.CreateMenuItem("FTSE All-World _Nordic", CreateEventHandler("ID_FTAW_NORDIC_REG"), "ID_FTAW_NORDIC_REG"));

                    // Industry gets the country-level row first and then the same seven regional
                    // rows, giving 8 leaves.
                    MenuItem ftaw_group = m_utils.CreateMenuItem("_Industry", null, "");
                    ftaw.Items.Add(ftaw_group);
                    // Country-level IDs here use CTRY (ID_FTAW_CTRY_GRP), not COUNTRY as in the
                    // other FTSE-style builders.
                    ftaw_group.Items.Add(m_utils.CreateMenuItem("Countr_y Industry", CreateEventHandler("ID_FTAW_CTRY_GRP"), "ID_FTAW_CTRY_GRP"));
                    ftaw_group.Items.Add(m_utils.CreateMenuItem("FTSE _All-World", CreateEventHandler("ID_FTAW_GRP"), "ID_FTAW_GRP"));
                    ftaw_group.Items.Add(m_utils.CreateMenuItem("FTSE All-World E_merging", CreateEventHandler("ID_FTAW_EMERGING_GRP"), "ID_FTAW_EMERGING_GRP"));
                    ftaw_group.Items.Add(m_utils.CreateMenuItem("FTSE All-World As_ia Pacific", CreateEventHandler("ID_FTAW_ASIA_PAC_GRP"), "ID_FTAW_ASIA_PAC_GRP"));
                    ftaw_group.Items.Add(m_utils.CreateMenuItem("FTSE All-World Asia Pacific x _JP", CreateEventHandler("ID_FTAW_ASIA_PAC_EX_JP_GRP"), "ID_FTAW_ASIA_PAC_EX_JP_GRP"));
                    ftaw_group.Items.Add(m_utils.CreateMenuItem("FTSE All-World _Europe", CreateEventHandler("ID_FTAW_EUR_GRP"), "ID_FTAW_EUR_GRP"));
                    ftaw_group.Items.Add(m_utils.CreateMenuItem("FTSE All-World Europe x _UK", CreateEventHandler("ID_FTAW_EUR_EX_UK_GRP"), "ID_FTAW_EUR_EX_UK_GRP"));
                    ftaw_group.Items.Add(m_utils.CreateMenuItem("FTSE All-World _Nordic", CreateEventHandler("ID_FTAW_NORDIC_GRP"), "ID_FTAW_NORDIC_GRP"));

                    // Sector repeats the Industry list row for row with _SEC IDs.
                    MenuItem ftaw_sector = m_utils.CreateMenuItem("_Sector", null, "");
                    ftaw.Items.Add(ftaw_sector);
                    // Same access-key letter as the Industry submenu's country row, so muscle
                    // memory carries across the two submenus.
                    ftaw_sector.Items.Add(m_utils.CreateMenuItem("Countr_y Sector", CreateEventHandler("ID_FTAW_CTRY_SEC"), "ID_FTAW_CTRY_SEC"));
                    ftaw_sector.Items.Add(m_utils.CreateMenuItem("FTSE _All-World", CreateEventHandler("ID_FTAW_SEC"), "ID_FTAW_SEC"));
                    ftaw_sector.Items.Add(m_utils.CreateMenuItem("FTSE All-World E_merging", CreateEventHandler("ID_FTAW_EMERGING_SEC"), "ID_FTAW_EMERGING_SEC"));
                    ftaw_sector.Items.Add(m_utils.CreateMenuItem("FTSE All-World As_ia Pacific", CreateEventHandler("ID_FTAW_ASIA_PAC_SEC"), "ID_FTAW_ASIA_PAC_SEC"));
                    ftaw_sector.Items.Add(m_utils.CreateMenuItem("FTSE All-World Asia Pacific x _JP", CreateEventHandler("ID_FTAW_ASIA_PAC_EX_JP_SEC"), "ID_FTAW_ASIA_PAC_EX_JP_SEC"));
                    ftaw_sector.Items.Add(m_utils.CreateMenuItem("FTSE All-World _Europe", CreateEventHandler("ID_FTAW_EUR_SEC"), "ID_FTAW_EUR_SEC"));
                    ftaw_sector.Items.Add(m_utils.CreateMenuItem("FTSE All-World Europe x _UK", CreateEventHandler("ID_FTAW_EUR_EX_UK_SEC"), "ID_FTAW_EUR_EX_UK_SEC"));
                    ftaw_sector.Items.Add(m_utils.CreateMenuItem("FTSE All-World _Nordic", CreateEventHandler("ID_FTAW_NORDIC_SEC"), "ID_FTAW_NORDIC_SEC"));
                }
            }
            /// <summary>
            /// Gated by m_bFTSPAccess with the ID_FTSP_ prefix. Its regional list has six rows,
            /// with no emerging-markets row unlike the all-world builder, giving 1 + 6 + 7 + 7
            /// leaves.
            /// </summary>
            private void BuildFTSEWorldMenu()
            {
                if (true == m_bFTSPAccess)
                {
                    // The top-level label differs from the all-world entry, so both can coexist in
                    // m_menu when both flags are true.
                    MenuItem ftsp = m_utils.CreateMenuItem("FTSE _World", null, "");
                    m_menu.Add(ftsp);

                    ftsp.Items.Add(m_utils.CreateMenuItem("_Country", CreateEventHandler("ID_FTSP_COUNTRY"), ""));
                    // Region holds the whole-index row and five subregions, each with a _REG ID.
                    MenuItem ftsp_region = m_utils.CreateMenuItem("_Region", null, "");
                    ftsp.Items.Add(ftsp_region);
                    // The whole-index row IDs carry no region part (ID_FTSP_REG, ID_FTSP_GRP,
                    // ID_FTSP_SEC), unlike the subregion rows.
                    ftsp_region.Items.Add(m_utils.CreateMenuItem("FTSE _World", CreateEventHandler("ID_FTSP_REG"), "ID_FTSP_REG"));
                    ftsp_region.Items.Add(m_utils.CreateMenuItem("FTSE World As_ia Pacific", CreateEventHandler("ID_FTSP_ASIA_PAC_REG"), "ID_FTSP_ASIA_PAC_REG"));
                    ftsp_region.Items.Add(m_utils.CreateMenuItem("FTSE World Asia Pacific x _JP", CreateEventHandler("ID_FTSP_ASIA_PAC_EX_JP_REG"), "ID_FTSP_ASIA_PAC_EX_JP_REG"));
                    ftsp_region.Items.Add(m_utils.CreateMenuItem("FTSE World _Europe", CreateEventHandler("ID_FTSP_EUR_REG"), "ID_FTSP_EUR_REG"));
                    ftsp_region.Items.Add(m_utils.CreateMenuItem("FTSE World Europe x _UK", CreateEventHandler("ID_FTSP_EUR_EX_UK_REG"), "ID_FTSP_EUR_EX_UK_REG"));
                    ftsp_region.Items.Add(m_utils.CreateMenuItem("FTSE World _Nordic", CreateEventHandler("ID_FTSP_NORDIC_REG"), "ID_FTSP_NORDIC_REG"));

                    // Industry prepends a country-level row (ID_FTSP_CTRY_GRP) to the six regional
                    // rows.
                    MenuItem ftsp_group = m_utils.CreateMenuItem("_Industry", null, "");
                    ftsp.Items.Add(ftsp_group);
                    ftsp_group.Items.Add(m_utils.CreateMenuItem("_Country Industry", CreateEventHandler("ID_FTSP_CTRY_GRP"), "ID_FTSP_CTRY_GRP"));
                    ftsp_group.Items.Add(m_utils.CreateMenuItem("FTSE _World", CreateEventHandler("ID_FTSP_GRP"), "ID_FTSP_GRP"));
                    ftsp_group.Items.Add(m_utils.CreateMenuItem("FTSE World As_ia Pacific", CreateEventHandler("ID_FTSP_ASIA_PAC_GRP"), "ID_FTSP_ASIA_PAC_GRP"));
                    ftsp_group.Items.Add(m_utils.CreateMenuItem("FTSE World Asia Pacific x _JP", CreateEventHandler("ID_FTSP_ASIA_PAC_EX_JP_GRP"), "ID_FTSP_ASIA_PAC_EX_JP_GRP"));
                    ftsp_group.Items.Add(m_utils.CreateMenuItem("FTSE World _Europe", CreateEventHandler("ID_FTSP_EUR_GRP"), "ID_FTSP_EUR_GRP"));
                    ftsp_group.Items.Add(m_utils.CreateMenuItem("FTSE World Europe x _UK", CreateEventHandler("ID_FTSP_EUR_EX_UK_GRP"), "ID_FTSP_EUR_EX_UK_GRP"));
                    ftsp_group.Items.Add(m_utils.CreateMenuItem("FTSE World _Nordic", CreateEventHandler("ID_FTSP_NORDIC_GRP"), "ID_FTSP_NORDIC_GRP"));

                    // Sector is the last submenu; it mirrors Industry with _SEC IDs.
                    MenuItem ftsp_sector = m_utils.CreateMenuItem("_Sector", null, "");
                    ftsp.Items.Add(ftsp_sector);
                    // Country-level sector row, keyed ID_FTSP_CTRY_SEC, parallel to
                    // ID_FTAW_CTRY_SEC in the all-world builder.
                    ftsp_sector.Items.Add(m_utils.CreateMenuItem("Countr_y Sector", CreateEventHandler("ID_FTSP_CTRY_SEC"), "ID_FTSP_CTRY_SEC"));
                    ftsp_sector.Items.Add(m_utils.CreateMenuItem("FTSE _World", CreateEventHandler("ID_FTSP_SEC"), "ID_FTSP_SEC"));
                    ftsp_sector.Items.Add(m_utils.CreateMenuItem("FTSE World As_ia Pacific", CreateEventHandler("ID_FTSP_ASIA_PAC_SEC"), "ID_FTSP_ASIA_PAC_SEC"));
                    ftsp_sector.Items.Add(m_utils.CreateMenuItem("FTSE World Asia Pacific x _JP", CreateEventHandler("ID_FTSP_ASIA_PAC_EX_JP_SEC"), "ID_FTSP_ASIA_PAC_EX_JP_SEC"));
                    ftsp_sector.Items.Add(m_utils.CreateMenuItem("FTSE World _Europe", CreateEventHandler("ID_FTSP_EUR_SEC"), "ID_FTSP_EUR_SEC"));
                    ftsp_sector.Items.Add(m_utils.CreateMenuItem("FTSE World Europe x _UK", CreateEventHandler("ID_FTSP_EUR_EX_UK_SEC"), "ID_FTSP_EUR_EX_UK_SEC"));
                    // Final row of the last builder; adding a row to any submenu means adding the
                    // matching ID on the handler side as well.
                    ftsp_sector.Items.Add(m_utils.CreateMenuItem("FTSE World _Nordic", CreateEventHandler("ID_FTSP_NORDIC_SEC"), "ID_FTSP_NORDIC_SEC"));
                }
            }
 
        }
     }
}
