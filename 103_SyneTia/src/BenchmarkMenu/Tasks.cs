/*
 * Holds string constants used by the benchmark menu, and a parameter object that callers set up by
 * chaining setters before handing it on. Each setter stores one value and returns the same
 * instance, so calls can be chained in any order, and a later call overwrites an earlier one.
 */
namespace SyneTia.BenchmarkMenu
{
    using System;
    using System.Collections.Generic;


    /// <summary>
    /// Internal, so these constants are visible only inside this assembly; being const, their
    /// values are copied into the code that uses them when it is built.
    /// </summary>
    internal class Consts
    {
        /*******************************
        *  Constants
        *******************************/
        public const string g_sRET = "varRET";
        public const string g_sCCY = "varCCY";

        public const string g_sDefaultRET = "RETURN";
        public const string g_sDefaultCCY = "LOCAL";

        public const string GLB_PRICE = "1";

        public const string FTSE_ALLSHARE = "180554";  // FTSE Global All-Share
        public const string FTSE_350 = "186801"; // FTSE 350
        public const string FTSE_350_HY = "181134"; // FTSE 350 High Yield
        public const string FTSE_350_LY = "181135"; // FTSE 350 Low Yield
        public const string FTSE_250 = "186800"; // FTSE 250
        public const string FTSE_100 = "180555"; // FTSE 100
        public const string FTSE_ALL_SMALL = "183858"; // FTSE All-Small
        public const string FTSE_SMLL = "186838"; // FTSE Small Cap
        public const string FTSE_FLEDG = "181136"; // FTSE Fledgling Index

        public const string g_sNA = "@NA";
    };

    /// <summary>
    /// The constructor defaults are single selection, an empty initial selection, neither extra
    /// menu, and two empty dictionaries, so neither dictionary is null unless SetWidgetArgs is
    /// given null.
    /// </summary>
    public class BenchmarkMenuParams
    {
        public bool m_bMultiSelect;
        public string m_iInitialSel;
        public bool m_addUBLookupMenu;
        public bool m_addUBCreateComposMenu;

        public Dictionary<string, string> m_mapArgs;
        public Dictionary<string, string> m_launchParams;

        public BenchmarkMenuParams()
        {
            m_bMultiSelect = false;
            m_iInitialSel = "";
            m_addUBLookupMenu = false;
            m_addUBCreateComposMenu = false;
            m_mapArgs = new Dictionary<string, string>();
            m_launchParams = new Dictionary<string, string>();
        }

        public BenchmarkMenuParams SetMultiSelect(bool bMultiSelect)
        {
            m_bMultiSelect = bMultiSelect;
            return this;
        }

        public BenchmarkMenuParams SetInitialSelection(string iInitialSel)
        {
            m_iInitialSel = iInitialSel;
            return this;
        }

        public BenchmarkMenuParams AddUBLookupMenu(bool addUBLookupMenu)
        {
            m_addUBLookupMenu = addUBLookupMenu;
            return this;
        }

        public BenchmarkMenuParams AddUBCreateComposMenu(bool addUBCreateComposMenu)
        {
            m_addUBCreateComposMenu = addUBCreateComposMenu;
            return this;
        }

        /// <summary>
        /// Stores the caller's dictionary itself rather than a copy, so later changes the caller
        /// makes to it show up here, and the previous dictionary is dropped.
        /// </summary>
        public BenchmarkMenuParams SetWidgetArgs(Dictionary<string, string> mapArgs)
        {
            m_mapArgs = mapArgs;
            return this;
        }

        /// <summary>
        /// Empties the existing launch dictionary in place, so anyone holding a reference to it
        /// sees it emptied too.
        /// </summary>
        public BenchmarkMenuParams ResetLaunchParams()
        {
            m_launchParams.Clear();
            return this;
        }

    }
}
