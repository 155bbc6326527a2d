/*
 * Builds the top-level headers of the benchmark lookup menu for several index and bond families,
 * each gated by boolean access fields held elsewhere in the partial class. Each Build method adds
 * at most one header to m_menu, except the index-family builder, which can add up to three
 * entries. Each header is filled with nested submenus and leaf items made by
 * m_utils.CreateMenuItem. Every leaf passes the same id string twice, once to CreateEventHandler
 * and once as the last argument, and every container passes a null handler and an empty string.
 * Within a header, display order follows the order of the Items.Add calls. The corp/sov builder
 * splits header creation from filling and routes each provider submenu through AddCorpSovSubmenu,
 * so the filling step can also target a ContextMenu.
 */
using System.Windows;
using System.Collections.ObjectModel;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using PSD = BelreVo.Platform.Dialogs;
using BelreVo.Utilities.Atlas;
using SyneTia.BenchmarkMenu;

using log4net;
using Newtonsoft.Json;


namespace SyneTia.BenchmarkMenu
{
    partial class BenchmarkLookupMenu
    {
        
        #region Menu Build
        #region Russell Menu
        /// <summary>
        /// Adds the Russell header and its per-index submenus. Does nothing unless m_bRUSSAccess is
        /// set.
        /// </summary>
        private void BuildRussellMenu()
        {
            // The whole block sits inside this check, including the two flat fallback leaves in
            // the else branch further down. Without m_bRUSSAccess this method adds nothing to
            // m_menu at all.
            if (m_bRUSSAccess)
            {
                // The underscore marks R as the WPF access key. A null handler and empty tag make
                // this a pure container. The same pattern is used for every header and submenu
                // below.
                System.Windows.Controls.MenuItem russElement = m_utils.CreateMenuItem("_Russell", null, "");

                // Add the menu item to the menu
                m_menu.Add(russElement);

                //* RUSSELL 1000
                System.Windows.Controls.MenuItem russ1000 = m_utils.CreateMenuItem("Russell 1000", null, "");
                // The submenu is attached to its parent before it is filled. The collection is
                // live, so items added afterwards still show, and Items.Add order is display
                // order.
                russElement.Items.Add(russ1000);
                
                //* RUSSELL 1000
                russ1000.Items.Add(m_utils.CreateMenuItem("Russell 1000",            CreateEventHandler("ID_RUSS_1000"), "ID_RUSS_1000"));
                // Id suffixes follow a fixed pattern here: G and V attach with no underscore,
                // while _SEC, _SUB and _IND attach with one. Keep the id passed to
                // CreateEventHandler identical to the one passed as the last argument when editing
                // a leaf, as every leaf in this file does.
                russ1000.Items.Add(m_utils.CreateMenuItem("Russell 1000 Growth",     CreateEventHandler("ID_RUSS_1000G"), "ID_RUSS_1000G"));
                russ1000.Items.Add(m_utils.CreateMenuItem("Russell 1000 Value",      CreateEventHandler("ID_RUSS_1000V"), "ID_RUSS_1000V"));
                russ1000.Items.Add(m_utils.CreateMenuItem("Russell 1000 Sector",     CreateEventHandler("ID_RUSS_1000_SEC"), "ID_RUSS_1000_SEC"));
                russ1000.Items.Add(m_utils.CreateMenuItem("Russell 1000 Subsector",  CreateEventHandler("ID_RUSS_1000_SUB"), "ID_RUSS_1000_SUB"));
                russ1000.Items.Add(m_utils.CreateMenuItem("Russell 1000 Industry",   CreateEventHandler("ID_RUSS_1000_IND"), "ID_RUSS_1000_IND"));

                //***********************************************
                // * RUSSELL 2000
                System.Windows.Controls.MenuItem russ2000 = m_utils.CreateMenuItem("Russell 2000", null, "");
                // Each index block repeats one shape: create a container, attach it to
                // russElement, then add six leaves in the order base, Growth, Value, Sector,
                // Subsector, Industry.
                russElement.Items.Add(russ2000);
                russ2000.Items.Add(m_utils.CreateMenuItem("Russell 2000",            CreateEventHandler("ID_RUSS_2000"), "ID_RUSS_2000"));
                russ2000.Items.Add(m_utils.CreateMenuItem("Russell 2000 Growth",     CreateEventHandler("ID_RUSS_2000G"), "ID_RUSS_2000G"));
                russ2000.Items.Add(m_utils.CreateMenuItem("Russell 2000 Value",      CreateEventHandler("ID_RUSS_2000V"), "ID_RUSS_2000V"));
                russ2000.Items.Add(m_utils.CreateMenuItem("Russell 2000 Sector",     CreateEventHandler("ID_RUSS_2000_SEC"), "ID_RUSS_2000_SEC"));
                russ2000.Items.Add(m_utils.CreateMenuItem("Russell 2000 Subsector",  CreateEventHandler("ID_RUSS_2000_SUB"), "ID_RUSS_2000_SUB"));
                russ2000.Items.Add(m_utils.CreateMenuItem("Russell 2000 Industry",   CreateEventHandler("ID_RUSS_2000_IND"), "ID_RUSS_2000_IND"));

                //***********************************************
                // * 2500
                System.Windows.Controls.MenuItem russ2500 = m_utils.CreateMenuItem("Russell 2500", null, "");
                // Label and id are separate literals. Changing a label's text leaves the id, and
                // so the lookup it triggers, untouched.
                russElement.Items.Add(russ2500);
                russ2500.Items.Add(m_utils.CreateMenuItem("Russell 2500",            CreateEventHandler("ID_RUSS_2500"), "ID_RUSS_2500"));
                russ2500.Items.Add(m_utils.CreateMenuItem("Russell 2500 Growth",     CreateEventHandler("ID_RUSS_2500G"), "ID_RUSS_2500G"));
                russ2500.Items.Add(m_utils.CreateMenuItem("Russell 2500 Value",      CreateEventHandler("ID_RUSS_2500V"), "ID_RUSS_2500V"));
                russ2500.Items.Add(m_utils.CreateMenuItem("Russell 2500 Sector",     CreateEventHandler("ID_RUSS_2500_SEC"), "ID_RUSS_2500_SEC"));
                russ2500.Items.Add(m_utils.CreateMenuItem("Russell 2500 Subsector",  CreateEventHandler("ID_RUSS_2500_SUB"), "ID_RUSS_2500_SUB"));
                russ2500.Items.Add(m_utils.CreateMenuItem("Russell 2500 Industry",   CreateEventHandler("ID_RUSS_2500_IND"), "ID_RUSS_2500_IND"));

                //***********************************************
                // * RUSSELL 3000
                System.Windows.Controls.MenuItem russ3000 = m_utils.CreateMenuItem("Russell 3000", null, "");
                // These ids share the prefix ID_RUSS_3000 with the 3000E ids further down, for
                // example ID_RUSS_3000 and ID_RUSS_3000E. A prefix search or replace on
                // ID_RUSS_3000 also catches the extended entries.
                russElement.Items.Add(russ3000);
                russ3000.Items.Add(m_utils.CreateMenuItem("Russell 3000",            CreateEventHandler("ID_RUSS_3000"), "ID_RUSS_3000"));
                russ3000.Items.Add(m_utils.CreateMenuItem("Russell 3000 Growth",     CreateEventHandler("ID_RUSS_3000G"), "ID_RUSS_3000G"));
                russ3000.Items.Add(m_utils.CreateMenuItem("Russell 3000 Value",      CreateEventHandler("ID_RUSS_3000V"), "ID_RUSS_3000V"));
                russ3000.Items.Add(m_utils.CreateMenuItem("Russell 3000 Sector",     CreateEventHandler("ID_RUSS_3000_SEC"), "ID_RUSS_3000_SEC"));
                russ3000.Items.Add(m_utils.CreateMenuItem("Russell 3000 Subsector",  CreateEventHandler("ID_RUSS_3000_SUB"), "ID_RUSS_3000_SUB"));
                russ3000.Items.Add(m_utils.CreateMenuItem("Russell 3000 Industry",   CreateEventHandler("ID_RUSS_3000_IND"), "ID_RUSS_3000_IND"));

                //***********************************************
                // * RUSSELL MIDCAP
                System.Windows.Controls.MenuItem russMid = m_utils.CreateMenuItem("Russell Midcap", null, "");
                // The label reads Midcap while the ids are shortened to MID, for example
                // ID_RUSS_MIDG for the growth entry.
                russElement.Items.Add(russMid);
                russMid.Items.Add(m_utils.CreateMenuItem("Russell Midcap",            CreateEventHandler("ID_RUSS_MID"), "ID_RUSS_MID"));
                russMid.Items.Add(m_utils.CreateMenuItem("Russell Midcap Growth",     CreateEventHandler("ID_RUSS_MIDG"), "ID_RUSS_MIDG"));
                russMid.Items.Add(m_utils.CreateMenuItem("Russell Midcap Value",      CreateEventHandler("ID_RUSS_MIDV"), "ID_RUSS_MIDV"));
                russMid.Items.Add(m_utils.CreateMenuItem("Russell Midcap Sector",     CreateEventHandler("ID_RUSS_MID_SEC"), "ID_RUSS_MID_SEC"));
                russMid.Items.Add(m_utils.CreateMenuItem("Russell Midcap Subsector",  CreateEventHandler("ID_RUSS_MID_SUB"), "ID_RUSS_MID_SUB"));
                russMid.Items.Add(m_utils.CreateMenuItem("Russell Midcap Industry",   CreateEventHandler("ID_RUSS_MID_IND"), "ID_RUSS_MID_IND"));

                //***********************************************
                // * RUSSELL SMALLCAP
                System.Windows.Controls.MenuItem russSmall = m_utils.CreateMenuItem("Russell Small Cap", null, "");
                // The label writes Small Cap as two words but the ids use SMALL. Searching by
                // label text will not find the ids.
                russElement.Items.Add(russSmall);
                russSmall.Items.Add(m_utils.CreateMenuItem("Russell Small Cap",            CreateEventHandler("ID_RUSS_SMALL"), "ID_RUSS_SMALL"));
                russSmall.Items.Add(m_utils.CreateMenuItem("Russell Small Cap Growth",     CreateEventHandler("ID_RUSS_SMALLG"), "ID_RUSS_SMALLG"));
                russSmall.Items.Add(m_utils.CreateMenuItem("Russell Small Cap Value",      CreateEventHandler("ID_RUSS_SMALLV"), "ID_RUSS_SMALLV"));
                russSmall.Items.Add(m_utils.CreateMenuItem("Russell Small Cap Sector",     CreateEventHandler("ID_RUSS_SMALL_SEC"), "ID_RUSS_SMALL_SEC"));
                russSmall.Items.Add(m_utils.CreateMenuItem("Russell Small Cap Subsector",  CreateEventHandler("ID_RUSS_SMALL_SUB"), "ID_RUSS_SMALL_SUB"));
                russSmall.Items.Add(m_utils.CreateMenuItem("Russell Small Cap Industry",   CreateEventHandler("ID_RUSS_SMALL_IND"), "ID_RUSS_SMALL_IND"));

                //***********************************************
                // * RUSSELL TOP200
                System.Windows.Controls.MenuItem russTop200 = m_utils.CreateMenuItem("Russell Top 200", null, "");
                // Top 200 ids shorten the name to T200, for example ID_RUSS_T200_SUB.
                russElement.Items.Add(russTop200);
                russTop200.Items.Add(m_utils.CreateMenuItem("Russell Top 200",             CreateEventHandler("ID_RUSS_T200"), "ID_RUSS_T200"));
                russTop200.Items.Add(m_utils.CreateMenuItem("Russell Top 200 Growth",      CreateEventHandler("ID_RUSS_T200G"), "ID_RUSS_T200G"));
                russTop200.Items.Add(m_utils.CreateMenuItem("Russell Top 200 Value",       CreateEventHandler("ID_RUSS_T200V"), "ID_RUSS_T200V"));
                russTop200.Items.Add(m_utils.CreateMenuItem("Russell Top 200 Sector",      CreateEventHandler("ID_RUSS_T200_SEC"), "ID_RUSS_T200_SEC"));
                russTop200.Items.Add(m_utils.CreateMenuItem("Russell Top 200 Subsector",   CreateEventHandler("ID_RUSS_T200_SUB"), "ID_RUSS_T200_SUB"));
                russTop200.Items.Add(m_utils.CreateMenuItem("Russell Top 200 Industry",    CreateEventHandler("ID_RUSS_T200_IND"), "ID_RUSS_T200_IND"));

                //***********************************************
                // * RUSSELL TOP50
                System.Windows.Controls.MenuItem russTop50 = m_utils.CreateMenuItem("Russell Top 50", null, "");
                // Top 50 has no Growth or Value entries, unlike the other Russell indices.
                russElement.Items.Add(russTop50);
                // Worked count: seven blocks of six leaves plus these four give 42 + 4 = 46 leaves
                // under the header before the branch below. With m_bRUSSMicroAccess set, two more
                // six-leaf blocks raise it to 58.
                russTop50.Items.Add(m_utils.CreateMenuItem("Russell Top 50",             CreateEventHandler("ID_RUSS_T50"), "ID_RUSS_T50"));
                russTop50.Items.Add(m_utils.CreateMenuItem("Russell Top 50 Sector",      CreateEventHandler("ID_RUSS_T50_SEC"), "ID_RUSS_T50_SEC"));
                russTop50.Items.Add(m_utils.CreateMenuItem("Russell Top 50 Subsector",   CreateEventHandler("ID_RUSS_T50_SUB"), "ID_RUSS_T50_SUB"));
                russTop50.Items.Add(m_utils.CreateMenuItem("Russell Top 50 Industry",    CreateEventHandler("ID_RUSS_T50_IND"), "ID_RUSS_T50_IND"));


                //***********************************************
                // RUSSELL MICROCAP
                if (m_bRUSSMicroAccess)
                {
                    // Only with extended access do Microcap and 3000E get full submenus under the
                    // Russell header, after Top 50.
                    System.Windows.Controls.MenuItem russMicro = m_utils.CreateMenuItem("Russell Microcap", null, "");
                    // Attached to russElement after the Top 50 submenu, so with extended access it
                    // is the ninth submenu.
                    russElement.Items.Add(russMicro);
                    russMicro.Items.Add(m_utils.CreateMenuItem("Russell Microcap",            CreateEventHandler("ID_RUSS_MICRO"), "ID_RUSS_MICRO"));
                    russMicro.Items.Add(m_utils.CreateMenuItem("Russell Microcap Growth",     CreateEventHandler("ID_RUSS_MICROG"), "ID_RUSS_MICROG"));
                    russMicro.Items.Add(m_utils.CreateMenuItem("Russell Microcap Value",      CreateEventHandler("ID_RUSS_MICROV"), "ID_RUSS_MICROV"));
                    russMicro.Items.Add(m_utils.CreateMenuItem("Russell Microcap Sector",     CreateEventHandler("ID_RUSS_MICRO_SEC"), "ID_RUSS_MICRO_SEC"));
                    russMicro.Items.Add(m_utils.CreateMenuItem("Russell Microcap Subsector",  CreateEventHandler("ID_RUSS_MICRO_SUB"), "ID_RUSS_MICRO_SUB"));
                    russMicro.Items.Add(m_utils.CreateMenuItem("Russell Microcap Industry",   CreateEventHandler("ID_RUSS_MICRO_IND"), "ID_RUSS_MICRO_IND"));

                    // Built second in this branch, so it becomes the tenth and last submenu. It
                    // keeps the same six-leaf order as the 3000 block.
                    System.Windows.Controls.MenuItem russ3000E = m_utils.CreateMenuItem("Russell 3000E", null, "");
                    russElement.Items.Add(russ3000E);
                    russ3000E.Items.Add(m_utils.CreateMenuItem("Russell 3000E",            CreateEventHandler("ID_RUSS_3000E"), "ID_RUSS_3000E"));
                    russ3000E.Items.Add(m_utils.CreateMenuItem("Russell 3000E Growth",     CreateEventHandler("ID_RUSS_3000EG"), "ID_RUSS_3000EG"));
                    russ3000E.Items.Add(m_utils.CreateMenuItem("Russell 3000E Value",      CreateEventHandler("ID_RUSS_3000EV"), "ID_RUSS_3000EV"));
                    russ3000E.Items.Add(m_utils.CreateMenuItem("Russell 3000E Sector",     CreateEventHandler("ID_RUSS_3000E_SEC"), "ID_RUSS_3000E_SEC"));
                    russ3000E.Items.Add(m_utils.CreateMenuItem("Russell 3000E Subsector",  CreateEventHandler("ID_RUSS_3000E_SUB"), "ID_RUSS_3000E_SUB"));
                    russ3000E.Items.Add(m_utils.CreateMenuItem("Russell 3000E Industry",   CreateEventHandler("ID_RUSS_3000E_IND"), "ID_RUSS_3000E_IND"));
                }
                else
                {
                    // Without extended access, Microcap and 3000E are not left out. They become
                    // two flat leaves on the top-level menu, beside the Russell header rather than
                    // inside it. They reuse ID_RUSS_MICRO and ID_RUSS_3000E, so they fire the same
                    // lookups as the nested entries do with access.
                    m_menu.Add(m_utils.CreateMenuItem("Russell Micro Cap", CreateEventHandler("ID_RUSS_MICRO"), "ID_RUSS_MICRO"));
                    // With m_bRUSSAccess set and m_bRUSSMicroAccess clear, this method adds three
                    // entries to m_menu in this order: the header, the Microcap leaf, then this
                    // leaf. Their labels differ from the nested submenu labels even though the ids
                    // match.
                    m_menu.Add(m_utils.CreateMenuItem("Russell 3000 Enhanced", CreateEventHandler("ID_RUSS_3000E"), "ID_RUSS_3000E"));
                }
            }
        }
    #endregion

    #region FDS Aggregates Menu
    /// <summary>
    /// Adds the aggregates header. Does nothing unless m_bAggAccess is set.
    /// </summary>
    private void BuildFDSAggsMenu()
        {
            // Everything for this header is built inline and added only to m_menu. There is no
            // separate filling routine as in the corp/sov case.
            if (m_bAggAccess)
            {
                // The header goes into m_menu before it has children. Its children end up in the
                // order Country, Region, Sector, Industry.
                System.Windows.Controls.MenuItem fdsAggsElement = m_utils.CreateMenuItem("_BelreVo Aggregates", null, "");
        
                // Add the menu item to the menu
                m_menu.Add(fdsAggsElement);

                // Country is a direct leaf of the aggregates header. Region, Sector and Industry
                // below are submenus.
                fdsAggsElement.Items.Add(m_utils.CreateMenuItem("_Country", CreateEventHandler("ID_AGG_COUNTRY"), "ID_AGG_COUNTRY"));

                //* REGIONS
                System.Windows.Controls.MenuItem reg = m_utils.CreateMenuItem("_Region", null, "");

                // Region holds seven leaves and, unlike Sector and Industry, has no country-level
                // entry at its top.
                fdsAggsElement.Items.Add(reg);
                reg.Items.Add(m_utils.CreateMenuItem("World",                CreateEventHandler("ID_AGG_WORLD"), "ID_AGG_WORLD"));
                reg.Items.Add(m_utils.CreateMenuItem("World Asia Pacific",   CreateEventHandler("ID_AGG_ASIA_PAC"), "ID_AGG_ASIA_PAC"));
                // The x JP and x UK labels map to EX_JP and EX_UK inside the ids.
                reg.Items.Add(m_utils.CreateMenuItem("World Asia Pacific x JP", CreateEventHandler("ID_AGG_ASIA_PAC_EX_JP"), "ID_AGG_ASIA_PAC_EX_JP"));
                reg.Items.Add(m_utils.CreateMenuItem("World Europe", CreateEventHandler("ID_AGG_EUROPE"), "ID_AGG_EUROPE"));
                reg.Items.Add(m_utils.CreateMenuItem("World Europe x UK", CreateEventHandler("ID_AGG_EUROPE_EX_UK"), "ID_AGG_EUROPE_EX_UK"));
                reg.Items.Add(m_utils.CreateMenuItem("World Nordic",         CreateEventHandler("ID_AGG_NORDIC"), "ID_AGG_NORDIC"));
                reg.Items.Add(m_utils.CreateMenuItem("World North America",  CreateEventHandler("ID_AGG_NAMERICA"), "ID_AGG_NAMERICA"));

                //* SECTORS
                System.Windows.Controls.MenuItem fdsAggsSearch = m_utils.CreateMenuItem("_Sector", null, "");
                
                // Sector holds eight leaves: the country-level entry first, then the seven regions
                // in the same order as Region.
                fdsAggsElement.Items.Add(fdsAggsSearch);
                // The Sector and Industry submenus list the same regions as Region, each with its
                // own id suffix. Keep the three lists aligned when adding a region.
                fdsAggsSearch.Items.Add(m_utils.CreateMenuItem("Country Sector",        CreateEventHandler("ID_AGG_SECTOR"), "ID_AGG_SECTOR"));
                // Id suffixes are not uniform: World, Europe, Europe x UK, Nordic and North
                // America end in _SECTOR, while both Asia Pacific ids end in _SEC. Copy an
                // existing id exactly rather than rebuilding it from the pattern.
                fdsAggsSearch.Items.Add(m_utils.CreateMenuItem("World",                 CreateEventHandler("ID_AGG_WORLD_SECTOR"), "ID_AGG_WORLD_SECTOR"));
                fdsAggsSearch.Items.Add(m_utils.CreateMenuItem("World Asia Pacific",    CreateEventHandler("ID_AGG_ASIA_PAC_SEC"), "ID_AGG_ASIA_PAC_SEC"));
                fdsAggsSearch.Items.Add(m_utils.CreateMenuItem("World Asia Pacific x JP", CreateEventHandler("ID_AGG_ASIA_PAC_EX_JP_SEC"), "ID_AGG_ASIA_PAC_EX_JP_SEC"));
                fdsAggsSearch.Items.Add(m_utils.CreateMenuItem("World Europe",          CreateEventHandler("ID_AGG_EUROPE_SECTOR"), "ID_AGG_EUROPE_SECTOR"));
                fdsAggsSearch.Items.Add(m_utils.CreateMenuItem("World Europe x UK",     CreateEventHandler("ID_AGG_EUROPE_EX_UK_SECTOR"), "ID_AGG_EUROPE_EX_UK_SECTOR"));
                fdsAggsSearch.Items.Add(m_utils.CreateMenuItem("World Nordic",          CreateEventHandler("ID_AGG_NORDIC_SECTOR"), "ID_AGG_NORDIC_SECTOR"));
                fdsAggsSearch.Items.Add(m_utils.CreateMenuItem("World North America",   CreateEventHandler("ID_AGG_NAMERICA_SECTOR"), "ID_AGG_NAMERICA_SECTOR"));

                //* INDUSTRIES
                System.Windows.Controls.MenuItem fdsAggsInd = m_utils.CreateMenuItem("_Industry", null, "");
                
                // Industry has the same eight-leaf shape as Sector. Worked total for this header:
                // 1 country leaf + 7 region + 8 sector + 8 industry = 24 leaves.
                fdsAggsElement.Items.Add(fdsAggsInd);
                // The suffix split mirrors Sector. Both Asia Pacific ids end in _IND, the other
                // regions in _INDUSTRY, and the country-level id is plain ID_AGG_INDUSTRY.
                fdsAggsInd.Items.Add(m_utils.CreateMenuItem("Country Industry",      CreateEventHandler("ID_AGG_INDUSTRY"), "ID_AGG_INDUSTRY"));
                fdsAggsInd.Items.Add(m_utils.CreateMenuItem("World",                 CreateEventHandler("ID_AGG_WORLD_INDUSTRY"), "ID_AGG_WORLD_INDUSTRY"));
                fdsAggsInd.Items.Add(m_utils.CreateMenuItem("World Asia Pacific",    CreateEventHandler("ID_AGG_ASIA_PAC_IND"), "ID_AGG_ASIA_PAC_IND"));
                fdsAggsInd.Items.Add(m_utils.CreateMenuItem("World Asia Pacific x JP", CreateEventHandler("ID_AGG_ASIA_PAC_EX_JP_IND"), "ID_AGG_ASIA_PAC_EX_JP_IND"));
                fdsAggsInd.Items.Add(m_utils.CreateMenuItem("World Europe",          CreateEventHandler("ID_AGG_EUROPE_INDUSTRY"), "ID_AGG_EUROPE_INDUSTRY"));
                fdsAggsInd.Items.Add(m_utils.CreateMenuItem("World Europe x UK",     CreateEventHandler("ID_AGG_EUROPE_EX_UK_INDUSTRY"), "ID_AGG_EUROPE_EX_UK_INDUSTRY"));
                fdsAggsInd.Items.Add(m_utils.CreateMenuItem("World Nordic",          CreateEventHandler("ID_AGG_NORDIC_INDUSTRY"), "ID_AGG_NORDIC_INDUSTRY"));
                fdsAggsInd.Items.Add(m_utils.CreateMenuItem("World North America",   CreateEventHandler("ID_AGG_NAMERICA_INDUSTRY"), "ID_AGG_NAMERICA_INDUSTRY"));
            }
        }
    #endregion

    #region DJStoxx Menu
    /// <summary>
    /// Adds the STOXX header. Does nothing unless m_bSTOXXAccess is set. This header has no access
    /// key.
    /// </summary>
    private void BuildDJStoxxMenu()
        {
            // This header gets seven submenus. Their leaves are drawn from four levels that always
            // appear in the order Region, Industry, Supersector, Sector.
            if (m_bSTOXXAccess)
            {
                // A submenu that lacks a level leaves it out and keeps the remaining levels in the
                // same relative order.
                System.Windows.Controls.MenuItem stoxxElement = m_utils.CreateMenuItem("STOXX", null, "");
        
                // Add the menu item to the menu
                m_menu.Add(stoxxElement);

                //* EUROPE TMI
                System.Windows.Controls.MenuItem stoxxEUTmi = m_utils.CreateMenuItem("Europe _TMI", null, "");
        
                // Only the first four submenu labels carry an underscore, before T, 6, M and 0.
                // Keep that letter distinct from the others if another underscore label is added.
                stoxxElement.Items.Add(stoxxEUTmi);
                stoxxEUTmi.Items.Add(m_utils.CreateMenuItem("Region",      CreateEventHandler("ID_STOXX_EUROPE_TMI_REG"), "ID_STOXX_EUROPE_TMI_REG"));
                stoxxEUTmi.Items.Add(m_utils.CreateMenuItem("Industry",    CreateEventHandler("ID_STOXX_EUROPE_TMI_IND"), "ID_STOXX_EUROPE_TMI_IND"));
                stoxxEUTmi.Items.Add(m_utils.CreateMenuItem("Supersector", CreateEventHandler("ID_STOXX_EUROPE_TMI_SUPSEC"), "ID_STOXX_EUROPE_TMI_SUPSEC"));
                stoxxEUTmi.Items.Add(m_utils.CreateMenuItem("Sector",      CreateEventHandler("ID_STOXX_EUROPE_TMI_SEC"), "ID_STOXX_EUROPE_TMI_SEC"));

                //* EUROPE 600
                System.Windows.Controls.MenuItem stoxxEU600 = m_utils.CreateMenuItem("Europe _600", null, "");
      
                // This submenu stops at Supersector, giving three leaves and no Sector entry,
                // unlike the two TMI submenus on either side.
                stoxxElement.Items.Add(stoxxEU600);
                stoxxEU600.Items.Add(m_utils.CreateMenuItem("Region",      CreateEventHandler("ID_STOXX_EUROPE_600_REG"), "ID_STOXX_EUROPE_600_REG"));
                stoxxEU600.Items.Add(m_utils.CreateMenuItem("Industry",    CreateEventHandler("ID_STOXX_EUROPE_600_IND"), "ID_STOXX_EUROPE_600_IND"));
                stoxxEU600.Items.Add(m_utils.CreateMenuItem("Supersector", CreateEventHandler("ID_STOXX_EUROPE_600_SUPSEC"), "ID_STOXX_EUROPE_600_SUPSEC"));
        
                //***********************************************
                // ** EURO TMI
                System.Windows.Controls.MenuItem stoxxEuroTmi = m_utils.CreateMenuItem("Euro T_MI", null, "");
                
                // The ids use EURO where the first two submenus use EUROPE. The strings differ by
                // two letters, so check spelling when copying a line between blocks.
                stoxxElement.Items.Add(stoxxEuroTmi);
                stoxxEuroTmi.Items.Add(m_utils.CreateMenuItem("Region",      CreateEventHandler("ID_STOXX_EURO_TMI_REG"), "ID_STOXX_EURO_TMI_REG"));
                stoxxEuroTmi.Items.Add(m_utils.CreateMenuItem("Industry",    CreateEventHandler("ID_STOXX_EURO_TMI_IND"), "ID_STOXX_EURO_TMI_IND"));
                stoxxEuroTmi.Items.Add(m_utils.CreateMenuItem("Supersector", CreateEventHandler("ID_STOXX_EURO_TMI_SUPSEC"), "ID_STOXX_EURO_TMI_SUPSEC"));
                stoxxEuroTmi.Items.Add(m_utils.CreateMenuItem("Sector",      CreateEventHandler("ID_STOXX_EURO_TMI_SEC"), "ID_STOXX_EURO_TMI_SEC"));

                //***********************************************
                // ** EURO 600
                System.Windows.Controls.MenuItem stoxxEuro600 = m_utils.CreateMenuItem("Euro 6_00", null, "");
                
                // Same three-leaf shape as Europe 600: Region, Industry, Supersector.
                stoxxElement.Items.Add(stoxxEuro600);
                stoxxEuro600.Items.Add(m_utils.CreateMenuItem("Region",      CreateEventHandler("ID_STOXX_EURO_600_REG"), "ID_STOXX_EURO_600_REG"));
                stoxxEuro600.Items.Add(m_utils.CreateMenuItem("Industry",    CreateEventHandler("ID_STOXX_EURO_600_IND"), "ID_STOXX_EURO_600_IND"));
                stoxxEuro600.Items.Add(m_utils.CreateMenuItem("Supersector", CreateEventHandler("ID_STOXX_EURO_600_SUPSEC"), "ID_STOXX_EURO_600_SUPSEC"));

                //***********************************************
                // ** EUROPE EX UK TMI
                System.Windows.Controls.MenuItem stoxxEuropeExUkTmi = m_utils.CreateMenuItem("Europe ex UK TMI", null, "");
                
                // The ex-UK part of the name is written XUK in the ids, for example
                // ID_STOXX_EUROPE_XUK_TMI_SEC.
                stoxxElement.Items.Add(stoxxEuropeExUkTmi);
                stoxxEuropeExUkTmi.Items.Add(m_utils.CreateMenuItem("Region",      CreateEventHandler("ID_STOXX_EUROPE_XUK_TMI_REG"), "ID_STOXX_EUROPE_XUK_TMI_REG"));
                stoxxEuropeExUkTmi.Items.Add(m_utils.CreateMenuItem("Industry",    CreateEventHandler("ID_STOXX_EUROPE_XUK_TMI_IND"), "ID_STOXX_EUROPE_XUK_TMI_IND"));
                stoxxEuropeExUkTmi.Items.Add(m_utils.CreateMenuItem("Supersector", CreateEventHandler("ID_STOXX_EUROPE_XUK_TMI_SUPSEC"), "ID_STOXX_EUROPE_XUK_TMI_SUPSEC"));
                stoxxEuropeExUkTmi.Items.Add(m_utils.CreateMenuItem("Sector",      CreateEventHandler("ID_STOXX_EUROPE_XUK_TMI_SEC"), "ID_STOXX_EUROPE_XUK_TMI_SEC"));

                //***********************************************
                // ** EUROPE EX UK 600
                System.Windows.Controls.MenuItem stoxxEuropeExUk600 = m_utils.CreateMenuItem("Europe ex UK 600", null, "");
                
                // Only Region and Supersector appear here, so this submenu has two leaves, the
                // fewest under this header.
                stoxxElement.Items.Add(stoxxEuropeExUk600);
                stoxxEuropeExUk600.Items.Add(m_utils.CreateMenuItem("Region",      CreateEventHandler("ID_STOXX_EUROPE_XUK_600_REG"), "ID_STOXX_EUROPE_XUK_600_REG"));
                stoxxEuropeExUk600.Items.Add(m_utils.CreateMenuItem("Supersector", CreateEventHandler("ID_STOXX_EUROPE_XUK_600_SUPSEC"), "ID_STOXX_EUROPE_XUK_600_SUPSEC"));

                //***********************************************
                // ** NORDIC TMI
                System.Windows.Controls.MenuItem stoxxNordicTmi = m_utils.CreateMenuItem("Nordic TMI", null, "");
                
                // Nordic is shortened to NOR in the ids. Worked total for the header: 4 + 3 + 4 +
                // 3 + 4 + 2 + 3 = 23 leaves.
                stoxxElement.Items.Add(stoxxNordicTmi);
                stoxxNordicTmi.Items.Add(m_utils.CreateMenuItem("Region",      CreateEventHandler("ID_STOXX_NOR_TMI_REG"), "ID_STOXX_NOR_TMI_REG"));
                stoxxNordicTmi.Items.Add(m_utils.CreateMenuItem("Industry",    CreateEventHandler("ID_STOXX_NOR_TMI_IND"), "ID_STOXX_NOR_TMI_IND"));
                stoxxNordicTmi.Items.Add(m_utils.CreateMenuItem("Supersector", CreateEventHandler("ID_STOXX_NOR_TMI_SUPSEC"), "ID_STOXX_NOR_TMI_SUPSEC"));
            }
        }
    #endregion

    #region Municipal Bonds Menu
    /// <summary>
    /// Adds the Municipal Bonds header whenever m_bAccMuni is set. It gets children only when
    /// m_bAccMuniBarclays is also true. Otherwise the header is added with no items.
    /// </summary>
    private void BuildMuniBondsMenu()
        {
            // Only this flag decides whether the header appears. The provider flag below decides
            // only whether it gets children.
            if (m_bAccMuni)
            {
                System.Windows.Controls.MenuItem muniBondsElement = m_utils.CreateMenuItem("Municipal Bonds", null, "");
                m_menu.Add(muniBondsElement);

                // With both flags set, the header has one submenu holding four leaves.
                if (m_bAccMuniBarclays)
                {
                    // This is the only child the header can receive, so the header holds either
                    // this submenu or nothing.
                    System.Windows.Controls.MenuItem muniBarclays = m_utils.CreateMenuItem("Barclays Capital", null, "");
                    muniBondsElement.Items.Add(muniBarclays);
                    muniBarclays.Items.Add(m_utils.CreateMenuItem("Overall",     CreateEventHandler("ID_MUNI_BARCLAY_OVERALL"), "ID_MUNI_BARCLAY_OVERALL"));
                    // Here Rating comes before Maturity, the reverse of the corp/sov provider
                    // submenus. Rating is not gated by m_bAccCpSvRatings in this menu.
                    muniBarclays.Items.Add(m_utils.CreateMenuItem("Rating",      CreateEventHandler("ID_MUNI_BARCLAY_RATING"), "ID_MUNI_BARCLAY_RATING"));
                    muniBarclays.Items.Add(m_utils.CreateMenuItem("Maturity",    CreateEventHandler("ID_MUNI_BARCLAY_MATURITY"), "ID_MUNI_BARCLAY_MATURITY"));
                    muniBarclays.Items.Add(m_utils.CreateMenuItem("State",       CreateEventHandler("ID_MUNI_BARCLAY_STATE"), "ID_MUNI_BARCLAY_STATE"));
                }
            }
        }
    #endregion

    #region Corporate / Sovereign Bonds Menu
    /// <summary>
    /// Adds the Corp/Sovereign header and fills it with one submenu per provider the user is
    /// entitled to.
    /// </summary>
    private void BuildCorpSovBondsMenu()
        {
            // The same flag is checked again inside BuildCorpSovBondsSubmenus. With the flag set
            // but every provider flag clear, the header is still added to m_menu, with no
            // children.
            if (m_bAccCpSv)
            {
                System.Windows.Controls.MenuItem corpSovBondsMain = m_utils.CreateMenuItem("Corp/Sovereign Bonds", null, "");
                // The filling call below must name its type argument explicitly, because MenuType
                // appears in no parameter and so cannot be inferred from the object argument.
                m_menu.Add(corpSovBondsMain);
                
                // The header is passed as object so the same filling routine also serves a
                // ContextMenu as the parent.
                BuildCorpSovBondsSubmenus<System.Windows.Controls.MenuItem>(corpSovBondsMain);
            }
        }

        /// <summary>
        /// menuMain may be a MenuItem or a ContextMenu. The type argument is not read in this body.
        /// Providers are added in a fixed order: Barclays, BofA, Citi, JPM, iBOXX.
        /// </summary>
        private void BuildCorpSovBondsSubmenus<MenuType>(object menuMain)
        {
            // One variable is reused for every provider. Each branch reassigns it before adding,
            // so no provider's submenu is attached twice or under another name.
            System.Windows.Controls.MenuItem menuCorpSov =null;
            // This rechecks the corp/sov flag, so a direct caller gets nothing without access even
            // if provider flags are set.
            if (m_bAccCpSv)
            {
                // Each provider branch is independent. Any mix of provider flags yields just those
                // submenus, in the fixed order, with the rest skipped and no gaps left.
                if (m_bAccCpSvBarclays)
                {
                    // The submenu is built completely before AddCorpSovSubmenu attaches it, so the
                    // parent gains a finished submenu in a single Add.
                    menuCorpSov = m_utils.CreateMenuItem("Barclays Capital", null, "");
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Overall",     CreateEventHandler("ID_CPSV_BARCLAY_OVERALL"), "ID_CPSV_BARCLAY_OVERALL"));
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Maturity",    CreateEventHandler("ID_CPSV_BARCLAY_MATURITY"), "ID_CPSV_BARCLAY_MATURITY"));
                    // m_bAccCpSvRatings is shared by all providers. It adds or removes the rating
                    // entries for Barclays, BofA, Citi and iBOXX at once.
                    if (m_bAccCpSvRatings)
                    {
                        // Worked count for this provider: four leaves with the ratings flag, three
                        // without it.
                        menuCorpSov.Items.Add(m_utils.CreateMenuItem("Rating",      CreateEventHandler("ID_CPSV_BARCLAY_RATING"), "ID_CPSV_BARCLAY_RATING"));
                    }
                    // Country is added after the optional Rating, so it stays last whether or not
                    // ratings are allowed.
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Country",     CreateEventHandler("ID_CPSV_BARCLAY_COUNTRY"), "ID_CPSV_BARCLAY_COUNTRY"));
                    // menuMain is passed through unchanged, so this method never needs to know
                    // whether the parent is a MenuItem or a ContextMenu.
                    AddCorpSovSubmenu(menuMain, menuCorpSov);
                }


                // This provider has no Country leaf, so its submenu holds three leaves with
                // ratings and two without.
                if (m_bAccCpSvBofA)
                {
                    menuCorpSov = m_utils.CreateMenuItem("B of A / Merrill Lynch", null, "");
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Overall",     CreateEventHandler("ID_CPSV_BOFA_OVERALL"), "ID_CPSV_BOFA_OVERALL"));
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Maturity",    CreateEventHandler("ID_CPSV_BOFA_MATURITY"), "ID_CPSV_BOFA_MATURITY"));
                    if (m_bAccCpSvRatings)
                    {
                        menuCorpSov.Items.Add(m_utils.CreateMenuItem("Rating",      CreateEventHandler("ID_CPSV_BOFA_RATING"), "ID_CPSV_BOFA_RATING"));
                    }
                    // Attached after the first provider's submenu when both flags are set, as the
                    // second child of menuMain.
                    AddCorpSovSubmenu(menuMain, menuCorpSov);
                }

                // Same shape and flag rules as the previous provider: Overall, Maturity, then an
                // optional Rating.
                if (m_bAccCpSvCiti)
                {
                    menuCorpSov = m_utils.CreateMenuItem("Citigroup", null, "");
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Overall",     CreateEventHandler("ID_CPSV_CITI_OVERALL"), "ID_CPSV_CITI_OVERALL"));
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Maturity",    CreateEventHandler("ID_CPSV_CITI_MATURITY"), "ID_CPSV_CITI_MATURITY"));
                    if (m_bAccCpSvRatings)
                    {
                        menuCorpSov.Items.Add(m_utils.CreateMenuItem("Rating",      CreateEventHandler("ID_CPSV_CITI_RATING"), "ID_CPSV_CITI_RATING"));
                    }
                    AddCorpSovSubmenu(menuMain, menuCorpSov);
                }

                // JP Morgan has no rating entries, so m_bAccCpSvRatings does not affect it.
                if (m_bAccCpSvJPM)
                {
                    // Fixed four-leaf submenu: Overall, Maturity, Country, Country Maturity. No
                    // flag other than m_bAccCpSvJPM changes it.
                    menuCorpSov = m_utils.CreateMenuItem("JP Morgan", null, "");
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Overall",         CreateEventHandler("ID_CPSV_JPM_OVERALL"), "ID_CPSV_JPM_OVERALL"));
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Maturity",        CreateEventHandler("ID_CPSV_JPM_MATURITY"), "ID_CPSV_JPM_MATURITY"));
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Country",         CreateEventHandler("ID_CPSV_JPM_COUNTRY"), "ID_CPSV_JPM_COUNTRY"));
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Country Maturity",CreateEventHandler("ID_CPSV_JPM_COUNTRY_MAT"), "ID_CPSV_JPM_COUNTRY_MAT"));
                    AddCorpSovSubmenu(menuMain, menuCorpSov);
                }


                if (m_bAccCpSvIBOXX)
                {
                    // This provider has the longest submenu: six leaves with ratings, four
                    // without. Country Maturity comes before the rating entries, and Country comes
                    // after them.
                    menuCorpSov = m_utils.CreateMenuItem("iBOXX", null, "");
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Overall",     CreateEventHandler("ID_CPSV_IBOXX_OVERALL"), "ID_CPSV_IBOXX_OVERALL"));
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Maturity",    CreateEventHandler("ID_CPSV_IBOXX_MATURITY"), "ID_CPSV_IBOXX_MATURITY"));
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Country Maturity", CreateEventHandler("ID_CPSV_IBOXX_COUNTRY_MAT"), "ID_CPSV_IBOXX_COUNTRY_MAT"));
                    // iBOXX gets two rating entries, Rating Maturity and Rating, both behind the
                    // ratings flag.
                    if (m_bAccCpSvRatings)
                    {
                        // Rating Maturity is added before Rating, so it shows above Rating in the
                        // submenu.
                        menuCorpSov.Items.Add(m_utils.CreateMenuItem("Rating Maturity",    CreateEventHandler("ID_CPSV_IBOXX_RATING_MAT"), "ID_CPSV_IBOXX_RATING_MAT"));
                        menuCorpSov.Items.Add(m_utils.CreateMenuItem("Rating",             CreateEventHandler("ID_CPSV_IBOXX_RATING"), "ID_CPSV_IBOXX_RATING"));
                    }
                    // Country is added last, after the optional rating entries.
                    menuCorpSov.Items.Add(m_utils.CreateMenuItem("Country",             CreateEventHandler("ID_CPSV_IBOXX_COUNTRY"), "ID_CPSV_IBOXX_COUNTRY"));
                    // Worked total with every provider flag set: 4 + 3 + 3 + 4 + 6 = 20 leaves
                    // with ratings, and 3 + 2 + 2 + 4 + 4 = 15 without.
                    AddCorpSovSubmenu(menuMain, menuCorpSov);
                }
            }
        }

        /// <summary>
        /// Appends one provider submenu to the corp/sov parent. A null submenu is ignored. Any
        /// parent that is not a MenuItem is cast to ContextMenu.
        /// </summary>
        private void AddCorpSovSubmenu(object menuMain, System.Windows.Controls.MenuItem menuCorpSov)
        {
            // Only a non-null submenu reaches the parent. Both parent branches below then append
            // it to the end of that parent's Items.
            if (menuCorpSov != null)
            {
                // MenuItem is tested first, and any other parent takes the ContextMenu branch.
                // Callers therefore must pass a non-null MenuItem or ContextMenu as menuMain.
                if (menuMain is System.Windows.Controls.MenuItem)
                {
                    (menuMain as System.Windows.Controls.MenuItem).Items.Add(menuCorpSov);
                }
                else
                {
                    (menuMain as System.Windows.Controls.ContextMenu).Items.Add(menuCorpSov);
                }
            }
        }
        #endregion
    #endregion
    }
}
