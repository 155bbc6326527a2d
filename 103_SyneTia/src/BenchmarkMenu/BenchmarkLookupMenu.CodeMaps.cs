/*
 * Fills two string-to-string maps, m_mapBMCode and m_mapLMICode, with text expressions built from
 * local constants by string interpolation and concatenation. The m_mapBMCode keys all start with
 * "ID_" and each value is a call string such as CE_SP_BMRK_LOOKUP("SP50","SEC"); many groups are
 * written only when an access flag field or an m_utils.HasCode check allows it. The m_mapLMICode
 * keys all start with "GLB_" and are written with no conditions. The access flags and m_utils are
 * only read here, so they must be set before SetupBenchmarkCodeMaps runs. Nothing in the method
 * clears or removes entries, so keys written on an earlier call are not taken away by a later one.
 */
namespace SyneTia.BenchmarkMenu
{
    /// <summary>
    /// The Benchmark Lookup Menu class.
    /// </summary>
    internal partial class BenchmarkLookupMenu
    {
        /// <summary>
        /// Setup the Benchmark Code Maps.
        /// </summary>
        private void SetupBenchmarkCodeMaps()
        {
            // Function names that head the generated call strings; each is spliced in front of a
            // parenthesised argument list. For example, CmdIF with AC_WORLD and SEC yields
            // CE_MSCI_BMRK_LOOKUP("AC_WORLD","SEC");. Changing one of these values changes every
            // entry built from it.
            const string CmdIF = "CE_MSCI_BMRK_LOOKUP";
            const string CmdMSUS = "CE_MSUS_BMRK_LOOKUP";
            const string CmdHSBC = "CE_HSBC_BMRK_LOOKUP";
            const string CmdSP = "CE_SP_BMRK_LOOKUP";
            const string CmdGL_BMRK = "CE_FTSE_GL_BMRK_LOOKUP";
            const string CmdGL_AC_BMRK = "CE_FTSE_GL_AC_BMRK_LOOKUP";
            const string CmdGL_SC_BMRK = "CE_FTSE_GL_SC_BMRK_LOOKUP";
            const string CmdUK_BMRK = "CE_FTSE_UK_BMRK_LOOKUP";
            const string CmdE_BMRK = "CE_FTET_BMRK_LOOKUP";
            const string CmdJSE_BMRK = "CE_JSE_BMRK_LOOKUP";
            const string CmdXIN_BMRK = "CE_XIN_BMRK_LOOKUP";
            const string CmdAttr_BMRK = "CE_AGG_BMRK_LOOKUP";
            const string CmdSTOXX = "CE_STOXX_BMRK_LOOKUP";
            const string CmdASX_BMRK = "CE_ASX_BMRK_LOOKUP";
            // The Munis and CpSv names are called with one of three argument shapes: an empty
            // list, the number 0, or a quoted grouping keyword such as "MATURITY". CmdMunisLBC
            // appears only in the GLB_PRICE expression.
            const string CmdMUNIS = "LB_GENERIC_MUNI_IC_MAP";
            const string CmdMunisLBC = "LBC_MUNI_IC_MAP";
            const string CmdCpSvLB = "LB_GENERIC_IC_MAP";
            const string CmdCpSvML = "ML_GENERIC_IC_MAP";
            const string CmdCpSvSB = "SBF_GENERIC_IC_MAP";
            const string CmdCpSvJPM = "JPM_GENERIC_IC_MAP";
            const string CmdCpSvIBOXX = "IBX_GENERIC_IC_MAP";
            // CmdComps and CmdTreasury are only ever used with an empty argument list, in the two
            // unconditional entries at the end of the m_mapBMCode section.
            const string CmdComps = "GET_COMPS_DIALOG_RESULTS";
            const string CmdTreasury = "FG_TREASURY_SPREAD_ID";
            // AGG_IDX_CODE already carries its parentheses, so it is used as a complete call. It
            // is followed directly by AT_SIGN in GLB_AGGREGATES, with no argument list appended.
            const string AGG_IDX_CODE = "FGA_LOCAL_INDEX()";

            // AT_SIGN joins a call to a trailing quoted code, as in ...("SMEUR",...)@"SMEURL". The
            // level keywords that follow are passed as second arguments and are wrapped in double
            // quotes at each use, so the constants hold bare text.
            const string AT_SIGN = "@";
            const string SEC = "SEC";
            const string INDG = "INDG";
            const string IND = "IND";
            const string SUBIND = "SUBIND";
            const string SUBSEC = "SUBSEC";

            // Region keywords passed as the first argument to CmdIF. The six of them, combined
            // with the SEC, INDG and IND levels, give the 18 unconditional entries that follow.
            const string AC_WORLD = "AC_WORLD";
            const string WORLD = "WORLD";
            const string EMF = "EMF";
            const string EUROPE = "EUROPE";
            const string COUNTRY = "COUNTRY";
            const string EAFE = "EAFE";

            // EXCH, FI_TRMS, MTM_TRMS and PRICE_CHNG are inserted into the m_mapLMICode
            // expressions without quotes, so they appear there as bare names, not string literals.
            // WS_IND, FTAW_IND and LOC_EXCH_IND are always wrapped in escaped quotes where they
            // are used.
            const string EXCH = "PEXCHN";
            const string FI_TRMS = "ISON_FI_TERMS";
            const string MTM_TRMS = "ISON_MTM_TERMS";
            const string PRICE_CHNG = "ISON_PRICE";
            const string WS_IND = "181119";
            const string FTAW_IND = "I00010";
            const string LOC_EXCH_IND = "990100";

            // Everything from here through the ACAP_XJP entries is written regardless of any
            // access flag. This entry passes the literal "COUNTRY", which equals the COUNTRY
            // constant used below.
            m_mapBMCode["ID_COUNTRY_INDEX"] = $"{CmdIF}(\"COUNTRY\");";

            // Each key maps to a region and level pair. For example, WORLD with INDG gives
            // CE_MSCI_BMRK_LOOKUP("WORLD","INDG"); including the trailing semicolon that the
            // CmdIF, CmdMSUS and CmdSP entries carry.
            m_mapBMCode["ID_AC_WORLD_SEC"] = $"{CmdIF}(\"{AC_WORLD}\",\"{SEC}\");";
            m_mapBMCode["ID_WORLD_SEC"] = $"{CmdIF}(\"{WORLD}\",\"{SEC}\");";
            m_mapBMCode["ID_EMF_SEC"] = $"{CmdIF}(\"{EMF}\",\"{SEC}\");";
            m_mapBMCode["ID_EUROPE_SEC"] = $"{CmdIF}(\"{EUROPE}\",\"{SEC}\");";
            m_mapBMCode["ID_COUNTRY_SEC"] = $"{CmdIF}(\"{COUNTRY}\",\"{SEC}\");";
            m_mapBMCode["ID_EAFE_SEC"] = $"{CmdIF}(\"{EAFE}\",\"{SEC}\");";

            m_mapBMCode["ID_AC_WORLD_INDG"] = $"{CmdIF}(\"{AC_WORLD}\",\"{INDG}\");";
            m_mapBMCode["ID_WORLD_INDG"] = $"{CmdIF}(\"{WORLD}\",\"{INDG}\");";
            m_mapBMCode["ID_EMF_INDG"] = $"{CmdIF}(\"{EMF}\",\"{INDG}\");";
            m_mapBMCode["ID_EUROPE_INDG"] = $"{CmdIF}(\"{EUROPE}\",\"{INDG}\");";
            m_mapBMCode["ID_COUNTRY_INDG"] = $"{CmdIF}(\"{COUNTRY}\",\"{INDG}\");";
            m_mapBMCode["ID_EAFE_INDG"] = $"{CmdIF}(\"{EAFE}\",\"{INDG}\");";

            m_mapBMCode["ID_AC_WORLD_IND"] = $"{CmdIF}(\"{AC_WORLD}\",\"{IND}\");";
            m_mapBMCode["ID_WORLD_IND"] = $"{CmdIF}(\"{WORLD}\",\"{IND}\");";
            m_mapBMCode["ID_EMF_IND"] = $"{CmdIF}(\"{EMF}\",\"{IND}\");";
            m_mapBMCode["ID_EUROPE_IND"] = $"{CmdIF}(\"{EUROPE}\",\"{IND}\");";
            m_mapBMCode["ID_COUNTRY_IND"] = $"{CmdIF}(\"{COUNTRY}\",\"{IND}\");";
            m_mapBMCode["ID_EAFE_IND"] = $"{CmdIF}(\"{EAFE}\",\"{IND}\");";

            // These two groups quote their arguments with single quotes instead of double quotes,
            // and their keys use the _IG suffix for the INDG level, so ID_MSCI_AC_APAC_IG gives
            // CE_MSCI_BMRK_LOOKUP('ACAPAC','INDG');.
            m_mapBMCode["ID_MSCI_AC_APAC_SEC"] = $"{CmdIF}('ACAPAC','{SEC}');";
            m_mapBMCode["ID_MSCI_AC_APAC_IG"] = $"{CmdIF}('ACAPAC','{INDG}');";
            m_mapBMCode["ID_MSCI_AC_APAC_IND"] = $"{CmdIF}('ACAPAC','{IND}');";

            m_mapBMCode["ID_MSCI_AC_APACXJ_SEC"] = $"{CmdIF}('ACAP_XJP','{SEC}');";
            m_mapBMCode["ID_MSCI_AC_APACXJ_IG"] = $"{CmdIF}('ACAP_XJP','{INDG}');";
            m_mapBMCode["ID_MSCI_AC_APACXJ_IND"] = $"{CmdIF}('ACAP_XJP','{IND}');";

            // Either flag is enough for the five size-only entries. Only m_bMSCIUSAccess adds the
            // fifteen size-and-level entries below, so with just m_bMSCIUSCapAccess set, exactly
            // five ID_MSCI_US_ keys are written.
            if ((m_bMSCIUSAccess) || (m_bMSCIUSCapAccess))
            {
                m_mapBMCode["ID_MSCI_US_LC"] = $"{CmdMSUS}(\"LARGE\");";
                m_mapBMCode["ID_MSCI_US_MC"] = $"{CmdMSUS}(\"MID\");";
                m_mapBMCode["ID_MSCI_US_SC"] = $"{CmdMSUS}(\"SMALL\");";
                m_mapBMCode["ID_MSCI_US_PRIME"] = $"{CmdMSUS}(\"PRIME\");";
                m_mapBMCode["ID_MSCI_US_INV"] = $"{CmdMSUS}(\"INVEST\");";

                // Five sizes (LARGE, MID, SMALL, PRIME, INVEST) times three levels (SEC, INDG,
                // IND) give fifteen keys. The key suffix encodes both parts, e.g. ID_MSCI_US_PIG
                // is PRIME with INDG.
                if (m_bMSCIUSAccess)
                {
                    m_mapBMCode["ID_MSCI_US_LCS"] = $"{CmdMSUS}(\"LARGE\",\"{SEC}\");";
                    m_mapBMCode["ID_MSCI_US_LCIG"] = $"{CmdMSUS}(\"LARGE\",\"{INDG}\");";
                    m_mapBMCode["ID_MSCI_US_LCI"] = $"{CmdMSUS}(\"LARGE\",\"{IND}\");";

                    m_mapBMCode["ID_MSCI_US_MCS"] = $"{CmdMSUS}(\"MID\",\"{SEC}\");";
                    m_mapBMCode["ID_MSCI_US_MCIG"] = $"{CmdMSUS}(\"MID\",\"{INDG}\");";
                    m_mapBMCode["ID_MSCI_US_MCI"] = $"{CmdMSUS}(\"MID\",\"{IND}\");";

                    m_mapBMCode["ID_MSCI_US_SCS"] = $"{CmdMSUS}(\"SMALL\",\"{SEC}\");";
                    m_mapBMCode["ID_MSCI_US_SCIG"] = $"{CmdMSUS}(\"SMALL\",\"{INDG}\");";
                    m_mapBMCode["ID_MSCI_US_SCI"] = $"{CmdMSUS}(\"SMALL\",\"{IND}\");";

                    m_mapBMCode["ID_MSCI_US_PS"] = $"{CmdMSUS}(\"PRIME\",\"{SEC}\");";
                    m_mapBMCode["ID_MSCI_US_PIG"] = $"{CmdMSUS}(\"PRIME\",\"{INDG}\");";
                    m_mapBMCode["ID_MSCI_US_PI"] = $"{CmdMSUS}(\"PRIME\",\"{IND}\");";

                    m_mapBMCode["ID_MSCI_US_IS"] = $"{CmdMSUS}(\"INVEST\",\"{SEC}\");";
                    m_mapBMCode["ID_MSCI_US_IIG"] = $"{CmdMSUS}(\"INVEST\",\"{INDG}\");";
                    m_mapBMCode["ID_MSCI_US_II"] = $"{CmdMSUS}(\"INVEST\",\"{IND}\");";
                }
            }

            // Three-level gate: the "00HBD" code must be present, then at least one of three
            // further codes, and each further code unlocks its own group of three entries.
            if (m_utils.HasCode("00HBD"))
            {
                // The OR short-circuits at the first code that is held. Each code is checked again
                // below to decide its own group, so holding only "00HS2" writes ID_HSBC_COUNTRY
                // plus the three _GRP keys, four entries in all.
                bool bHasAnyHSBCPerm = (m_utils.HasCode("00HS1")) || (m_utils.HasCode("00HS2")) || (m_utils.HasCode("00HB4"));
                if (bHasAnyHSBCPerm)
                {
                    // Traced, this gives
                    // CE_HSBC_BMRK_LOOKUP("SMEUR","COUNTRY","LOC","PRICE")@"SMEURL". Unlike the
                    // CmdIF group, it has no trailing semicolon.
                    m_mapBMCode["ID_HSBC_COUNTRY"] = $"{CmdHSBC}(\"SMEUR\",\"{COUNTRY}\",\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";

                    if (m_utils.HasCode("00HS1"))
                    {
                        // The doubled comma leaves the second argument empty; the _REG entries
                        // omit the grouping argument that the _GRP ("EG") and _SEC ("SEC") entries
                        // fill in the same position.
                        m_mapBMCode["ID_HSBC_EUROPE_REG"] = $"{CmdHSBC}(\"SMEUR\",,\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                        m_mapBMCode["ID_HSBC_EUROLAND_REG"] = $"{CmdHSBC}(\"SMEURO\",,\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                        m_mapBMCode["ID_HSBC_EUR_EX_UK_REG"] = $"{CmdHSBC}(\"SMEUX\",,\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                    }
                    if (m_utils.HasCode("00HS2"))
                    {
                        m_mapBMCode["ID_HSBC_EUROPE_GRP"] = $"{CmdHSBC}(\"SMEUR\",\"EG\",\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                        m_mapBMCode["ID_HSBC_EUROLAND_GRP"] = $"{CmdHSBC}(\"SMEURO\",\"EG\",\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                        m_mapBMCode["ID_HSBC_EUR_EX_UK_GRP"] = $"{CmdHSBC}(\"SMEUX\",\"EG\",\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                    }
                    if (m_utils.HasCode("00HB4"))
                    {
                        m_mapBMCode["ID_HSBC_EUROPE_SEC"] = $"{CmdHSBC}(\"SMEUR\",\"SEC\",\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                        m_mapBMCode["ID_HSBC_EUROLAND_SEC"] = $"{CmdHSBC}(\"SMEURO\",\"SEC\",\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                        m_mapBMCode["ID_HSBC_EUR_EX_UK_SEC"] = $"{CmdHSBC}(\"SMEUX\",\"SEC\",\"LOC\",\"PRICE\"){AT_SIGN}\"SMEURL\"";
                    }
                }
            }

            // Written unconditionally: four index codes times four levels (SEC, INDG, IND, SUBIND)
            // give sixteen keys, each ending in a semicolon like the CmdIF group.
            m_mapBMCode["ID_SP50_SEC"] = $"{CmdSP}(\"SP50\",\"{SEC}\");";
            m_mapBMCode["ID_SPMC_SEC"] = $"{CmdSP}(\"SPMC\",\"{SEC}\");";
            m_mapBMCode["ID_SMLK_SEC"] = $"{CmdSP}(\"SMLK\",\"{SEC}\");";
            m_mapBMCode["ID_SRXK_SEC"] = $"{CmdSP}(\"SRXK\",\"{SEC}\");";
            m_mapBMCode["ID_SP50_INDG"] = $"{CmdSP}(\"SP50\",\"{INDG}\");";
            m_mapBMCode["ID_SPMC_INDG"] = $"{CmdSP}(\"SPMC\",\"{INDG}\");";
            m_mapBMCode["ID_SMLK_INDG"] = $"{CmdSP}(\"SMLK\",\"{INDG}\");";
            m_mapBMCode["ID_SRXK_INDG"] = $"{CmdSP}(\"SRXK\",\"{INDG}\");";
            m_mapBMCode["ID_SP50_IND"] = $"{CmdSP}(\"SP50\",\"{IND}\");";
            m_mapBMCode["ID_SPMC_IND"] = $"{CmdSP}(\"SPMC\",\"{IND}\");";
            m_mapBMCode["ID_SMLK_IND"] = $"{CmdSP}(\"SMLK\",\"{IND}\");";
            m_mapBMCode["ID_SRXK_IND"] = $"{CmdSP}(\"SRXK\",\"{IND}\");";
            m_mapBMCode["ID_SP50_SUBIND"] = $"{CmdSP}(\"SP50\",\"{SUBIND}\");";
            m_mapBMCode["ID_SPMC_SUBIND"] = $"{CmdSP}(\"SPMC\",\"{SUBIND}\");";
            m_mapBMCode["ID_SMLK_SUBIND"] = $"{CmdSP}(\"SMLK\",\"{SUBIND}\");";
            m_mapBMCode["ID_SRXK_SUBIND"] = $"{CmdSP}(\"SRXK\",\"{SUBIND}\");";

            // Seven first arguments times three forms (no level, "ECO", "SEC") give 21 keys, all
            // suffixed with @"181119" through WS_IND. The plain country entry passes "COUNTRY",
            // while its grouped forms pass "CTRY", e.g.
            // CE_FTSE_GL_BMRK_LOOKUP("CTRY","ECO")@"181119".
            if (m_bFTSPAccess)
            {
                m_mapBMCode["ID_FTSP_COUNTRY"] = $"{CmdGL_BMRK}(\"COUNTRY\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_REG"] = $"{CmdGL_BMRK}(\"WORLDS\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_ASIA_PAC_REG"] = $"{CmdGL_BMRK}(\"WIPACS\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_ASIA_PAC_EX_JP_REG"] = $"{CmdGL_BMRK}(\"WIPACXJA\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_EUR_REG"] = $"{CmdGL_BMRK}(\"WIEURS\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_EUR_EX_UK_REG"] = $"{CmdGL_BMRK}(\"WIEXUKS\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_NORDIC_REG"] = $"{CmdGL_BMRK}(\"WINORDS\"){AT_SIGN}\"{WS_IND}\"";

                m_mapBMCode["ID_FTSP_CTRY_GRP"] = $"{CmdGL_BMRK}(\"CTRY\",\"ECO\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_GRP"] = $"{CmdGL_BMRK}(\"WORLDS\",\"ECO\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_ASIA_PAC_GRP"] = $"{CmdGL_BMRK}(\"WIPACS\",\"ECO\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_ASIA_PAC_EX_JP_GRP"] = $"{CmdGL_BMRK}(\"WIPACXJA\",\"ECO\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_EUR_GRP"] = $"{CmdGL_BMRK}(\"WIEURS\",\"ECO\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_EUR_EX_UK_GRP"] = $"{CmdGL_BMRK}(\"WIEXUKS\",\"ECO\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_NORDIC_GRP"] = $"{CmdGL_BMRK}(\"WINORDS\",\"ECO\"){AT_SIGN}\"{WS_IND}\"";

                m_mapBMCode["ID_FTSP_CTRY_SEC"] = $"{CmdGL_BMRK}(\"CTRY\",\"SEC\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_SEC"] = $"{CmdGL_BMRK}(\"WORLDS\",\"SEC\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_ASIA_PAC_SEC"] = $"{CmdGL_BMRK}(\"WIPACS\",\"SEC\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_ASIA_PAC_EX_JP_SEC"] = $"{CmdGL_BMRK}(\"WIPACXJA\",\"SEC\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_EUR_SEC"] = $"{CmdGL_BMRK}(\"WIEURS\",\"SEC\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_EUR_EX_UK_SEC"] = $"{CmdGL_BMRK}(\"WIEXUKS\",\"SEC\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTSP_NORDIC_SEC"] = $"{CmdGL_BMRK}(\"WINORDS\",\"SEC\"){AT_SIGN}\"{WS_IND}\"";
            }

            // Every call here passes "AW" as a third argument, and the _REG entries leave the
            // second argument empty. Most entries append FTAW_IND; the two CTRY entries append
            // WS_IND, so check which suffix a row uses before copying it as a template.
            if (m_bFTAWAccess)
            {
                m_mapBMCode["ID_FTAW_COUNTRY"] = $"{CmdGL_BMRK}(\"COUNTRY\",,\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_REG"] = $"{CmdGL_BMRK}(\"AWORLDS\",,\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EMERGING_REG"] = $"{CmdGL_BMRK}(\"AWALLE\",,\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_ASIA_PAC_REG"] = $"{CmdGL_BMRK}(\"AWPACS\",,\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_ASIA_PAC_EX_JP_REG"] = $"{CmdGL_BMRK}(\"AWPACXJA\",,\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EUR_REG"] = $"{CmdGL_BMRK}(\"AWEURS\",,\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EUR_EX_UK_REG"] = $"{CmdGL_BMRK}(\"AWEXUKS\",,\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_NORDIC_REG"] = $"{CmdGL_BMRK}(\"AWNORDS\",,\"AW\"){AT_SIGN}\"{FTAW_IND}\"";

                m_mapBMCode["ID_FTAW_CTRY_GRP"] = $"{CmdGL_BMRK}(\"CTRY\",\"ECO\",\"AW\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTAW_GRP"] = $"{CmdGL_BMRK}(\"AWORLDS\",\"ECO\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EMERGING_GRP"] = $"{CmdGL_BMRK}(\"AWALLE\",\"ECO\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_ASIA_PAC_GRP"] = $"{CmdGL_BMRK}(\"AWPACS\",\"ECO\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_ASIA_PAC_EX_JP_GRP"] = $"{CmdGL_BMRK}(\"AWPACXJA\",\"ECO\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EUR_GRP"] = $"{CmdGL_BMRK}(\"AWEURS\",\"ECO\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EUR_EX_UK_GRP"] = $"{CmdGL_BMRK}(\"AWEXUKS\",\"ECO\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_NORDIC_GRP"] = $"{CmdGL_BMRK}(\"AWNORDS\",\"ECO\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";

                m_mapBMCode["ID_FTAW_CTRY_SEC"] = $"{CmdGL_BMRK}(\"CTRY\",\"SEC\",\"AW\"){AT_SIGN}\"{WS_IND}\"";
                m_mapBMCode["ID_FTAW_SEC"] = $"{CmdGL_BMRK}(\"AWORLDS\",\"SEC\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EMERGING_SEC"] = $"{CmdGL_BMRK}(\"AWALLE\",\"SEC\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_ASIA_PAC_SEC"] = $"{CmdGL_BMRK}(\"AWPACS\",\"SEC\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_ASIA_PAC_EX_JP_SEC"] = $"{CmdGL_BMRK}(\"AWPACXJA\",\"SEC\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EUR_SEC"] = $"{CmdGL_BMRK}(\"AWEURS\",\"SEC\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_EUR_EX_UK_SEC"] = $"{CmdGL_BMRK}(\"AWEXUKS\",\"SEC\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
                m_mapBMCode["ID_FTAW_NORDIC_SEC"] = $"{CmdGL_BMRK}(\"AWNORDS\",\"SEC\",\"AW\"){AT_SIGN}\"{FTAW_IND}\"";
            }

            // These calls take a quoted numeric code plus a level and have neither an @ suffix nor
            // a semicolon. Either flag writes the six entries here, and m_bFTUK2Access adds
            // seventeen more below, 23 in total.
            if ((m_bFTUK2Access) || (m_bFTUK1Access))
            {
                m_mapBMCode["ID_FTSE_ALLSHARE_GRP"] = $"{CmdUK_BMRK}(\"180554\",\"ECO\")";
                m_mapBMCode["ID_FTSE_ALLSHARE_SEC"] = $"{CmdUK_BMRK}(\"180554\",\"{SEC}\")";
                m_mapBMCode["ID_FTSE_350_SEC"] = $"{CmdUK_BMRK}(\"186801\",\"{SEC}\")";
                m_mapBMCode["ID_FTSE_ALL_SMALL_SEC"] = $"{CmdUK_BMRK}(\"183858\",\"{SEC}\")";
                m_mapBMCode["ID_FTSE_SMLL_SEC"] = $"{CmdUK_BMRK}(\"186838\",\"{SEC}\")";
                m_mapBMCode["ID_FTSE_FLEDG_SEC"] = $"{CmdUK_BMRK}(\"181136\",\"{SEC}\")";

                if (m_bFTUK2Access)
                {
                    // This nested block is reached only when the outer OR held and m_bFTUK2Access
                    // is set. It adds the SUBSEC level and the ECO groupings that the common block
                    // lacks.
                    m_mapBMCode["ID_FTSE_ALLSHARE_SSEC"] = $"{CmdUK_BMRK}(\"180554\",\"{SUBSEC}\")";

                    m_mapBMCode["ID_FTSE_350_GRP"] = $"{CmdUK_BMRK}(\"186801\",\"ECO\")";
                    m_mapBMCode["ID_FTSE_350_SSEC"] = $"{CmdUK_BMRK}(\"186801\",\"{SUBSEC}\")";
                    m_mapBMCode["ID_FTSE_350_HY_GRP"] = $"{CmdUK_BMRK}(\"181134\",\"ECO\")";
                    m_mapBMCode["ID_FTSE_350_HY_SEC"] = $"{CmdUK_BMRK}(\"181134\",\"{SEC}\")";
                    m_mapBMCode["ID_FTSE_350_HY_SSEC"] = $"{CmdUK_BMRK}(\"181134\",\"{SUBSEC}\")";
                    m_mapBMCode["ID_FTSE_350_LY_SSEC"] = $"{CmdUK_BMRK}(\"181135\",\"{SUBSEC}\")";
                    m_mapBMCode["ID_FTSE_350_LY_GRP"] = $"{CmdUK_BMRK}(\"181135\",\"ECO\")";
                    m_mapBMCode["ID_FTSE_350_LY_SEC"] = $"{CmdUK_BMRK}(\"181135\",\"{SEC}\")";
                    m_mapBMCode["ID_FTSE_250_GRP"] = $"{CmdUK_BMRK}(\"186800\",\"ECO\")";
                    m_mapBMCode["ID_FTSE_250_SEC"] = $"{CmdUK_BMRK}(\"186800\",\"{SEC}\")";
                    m_mapBMCode["ID_FTSE_250_SSEC"] = $"{CmdUK_BMRK}(\"186800\",\"{SUBSEC}\")";
                    m_mapBMCode["ID_FTSE_100_GRP"] = $"{CmdUK_BMRK}(\"180555\",\"ECO\")";
                    m_mapBMCode["ID_FTSE_100_SEC"] = $"{CmdUK_BMRK}(\"180555\",\"{SEC}\")";
                    m_mapBMCode["ID_FTSE_100_SSEC"] = $"{CmdUK_BMRK}(\"180555\",\"{SUBSEC}\")";
                    m_mapBMCode["ID_FTSE_SMLL_GRP"] = $"{CmdUK_BMRK}(\"186838\",\"ECO\")";
                    m_mapBMCode["ID_FTSE_SMLL_SSEC"] = $"{CmdUK_BMRK}(\"186838\",\"{SUBSEC}\")";
                }
            }

            // Either outer flag writes ten entries: four single-argument region calls, three with
            // "ECO" and three with SEC.
            if ((m_bFTSEEurFEMAccess) || (m_bFTSEEuropeanAccess))
            {
                m_mapBMCode["ID_FTSE_EUR_CTRY"] = $"{CmdE_BMRK}(\"COUNTRY\")";
                m_mapBMCode["ID_FTSE_EUR_300_REG"] = $"{CmdE_BMRK}(\"E3XXXXXX\")";
                m_mapBMCode["ID_FTSE_EUROZONE_REG"] = $"{CmdE_BMRK}(\"3ECXXXXX\")";
                m_mapBMCode["ID_FTSE_EUR_X_UK_REG"] = $"{CmdE_BMRK}(\"3XUKXXXX\")";

                m_mapBMCode["ID_FTSE_EUR_300_GRP"] = $"{CmdE_BMRK}(\"E3XXXXXX\",\"ECO\")";
                m_mapBMCode["ID_FTSE_EUROZONE_GRP"] = $"{CmdE_BMRK}(\"3ECXXXXX\",\"ECO\")";
                m_mapBMCode["ID_FTSE_EUR_X_UK_GRP"] = $"{CmdE_BMRK}(\"3XUKXXXX\",\"ECO\")";

                m_mapBMCode["ID_FTSE_EUR_300_SEC"] = $"{CmdE_BMRK}(\"E3XXXXXX\",\"{SEC}\")";
                m_mapBMCode["ID_FTSE_EUROZONE_SEC"] = $"{CmdE_BMRK}(\"3ECXXXXX\",\"{SEC}\")";
                m_mapBMCode["ID_FTSE_EUR_X_UK_SEC"] = $"{CmdE_BMRK}(\"3XUKXXXX\",\"{SEC}\")";

                // m_bFTSEEurFE2Access is tested only inside the outer condition, so on its own,
                // without either outer flag, it adds nothing.
                if (m_bFTSEEurFE2Access)
                {
                    m_mapBMCode["ID_FTSE_EUR_CTRY_GRP"] = $"{CmdE_BMRK}(\"CTRY\",\"ECO\")";
                    m_mapBMCode["ID_FTSE_EUR_CTRY_SEC"] = $"{CmdE_BMRK}(\"CTRY\",\"{SEC}\")";
                    m_mapBMCode["ID_FTSE_X_EUROZONE_REG"] = $"{CmdE_BMRK}(\"3XECXXXX\")";
                    m_mapBMCode["ID_FTSE_X_EUROZONE_GRP"] = $"{CmdE_BMRK}(\"3XECXXXX\",\"ECO\")";
                    m_mapBMCode["ID_FTSE_X_EUROZONE_SEC"] = $"{CmdE_BMRK}(\"3XECXXXX\",\"{SEC}\")";
                }
            }

            // This block is independent of the one above. With m_bFTSEEurFEMAccess and
            // m_bFTSEEurFE2Access set, 10 + 5 + 3 = 18 entries are written across the three
            // blocks.
            if (m_bFTSEEurFEMAccess)
            {
                m_mapBMCode["ID_FTSE_EUROMID_REG"] = $"{CmdE_BMRK}(\"M0X\")";
                m_mapBMCode["ID_FTSE_EUROMID_GRP"] = $"{CmdE_BMRK}(\"M0X\",\"ECO\")";
                m_mapBMCode["ID_FTSE_EUROMID_SEC"] = $"{CmdE_BMRK}(\"M0X\",\"{SEC}\")";
            }
            // Each of these two blocks writes one code in three forms: bare, with "ECO", and with
            // SEC. Like the UK and European groups, they carry no @ suffix.
            if (m_bFTSEJSEAccess)
            {
                m_mapBMCode["ID_FTSE_NAMIBIA"] = $"{CmdJSE_BMRK}(\"N098XXXX\")";
                m_mapBMCode["ID_FTSE_NAMIBIA_GRP"] = $"{CmdJSE_BMRK}(\"N098XXXX\",\"ECO\")";
                m_mapBMCode["ID_FTSE_NAMIBIA_SEC"] = $"{CmdJSE_BMRK}(\"N098XXXX\",\"{SEC}\")";
            }
            if (m_bFTSEXinhuaAccess)
            {
                m_mapBMCode["ID_FTSE_XINHUA"] = $"{CmdXIN_BMRK}(\"XIN4X000\")";
                m_mapBMCode["ID_FTSE_XINHUA_GRP"] = $"{CmdXIN_BMRK}(\"XIN4X000\",\"ECO\")";
                m_mapBMCode["ID_FTSE_XINHUA_SEC"] = $"{CmdXIN_BMRK}(\"XIN4X000\",\"{SEC}\")";
            }

            // Seven first arguments times three forms give 21 keys, each passing "AC" as the third
            // argument. As in the other global groups, the plain country entry uses "COUNTRY" and
            // the grouped ones use "CTRY".
            if (m_bFTGAllCapAccess)
            {
                m_mapBMCode["ID_FTAC_COUNTRY"] = $"{CmdGL_AC_BMRK}(\"COUNTRY\",,\"AC\")";
                m_mapBMCode["ID_FTGAC_REG"] = $"{CmdGL_AC_BMRK}(\"GEISAC00\",,\"AC\")";
                m_mapBMCode["ID_FTAC_AP_REG"] = $"{CmdGL_AC_BMRK}(\"ACAPS000\",,\"AC\")";
                m_mapBMCode["ID_FTAC_AP_X_JP_REG"] = $"{CmdGL_AC_BMRK}(\"ACPACXJP\",,\"AC\")";
                m_mapBMCode["ID_FTAC_EMERG_REG"] = $"{CmdGL_AC_BMRK}(\"ACALLE00\",,\"AC\")";
                m_mapBMCode["ID_FTAC_EUR_REG"] = $"{CmdGL_AC_BMRK}(\"ACEUR000\",,\"AC\")";
                m_mapBMCode["ID_FTAC_NAMERICA_REG"] = $"{CmdGL_AC_BMRK}(\"ACNAS000\",,\"AC\")";

                m_mapBMCode["ID_FTAC_COUNTRY_GRP"] = $"{CmdGL_AC_BMRK}(\"CTRY\",\"ECO\",\"AC\")";
                m_mapBMCode["ID_FTGAC_GRP"] = $"{CmdGL_AC_BMRK}(\"GEISAC00\",\"ECO\",\"AC\")";
                m_mapBMCode["ID_FTAC_AP_GRP"] = $"{CmdGL_AC_BMRK}(\"ACAPS000\",\"ECO\",\"AC\")";
                m_mapBMCode["ID_FTAC_AP_X_JP_GRP"] = $"{CmdGL_AC_BMRK}(\"ACPACXJP\",\"ECO\",\"AC\")";
                m_mapBMCode["ID_FTAC_EMERG_GRP"] = $"{CmdGL_AC_BMRK}(\"ACALLE00\",\"ECO\",\"AC\")";
                m_mapBMCode["ID_FTAC_EUR_GRP"] = $"{CmdGL_AC_BMRK}(\"ACEUR000\",\"ECO\",\"AC\")";
                m_mapBMCode["ID_FTAC_NAMERICA_GRP"] = $"{CmdGL_AC_BMRK}(\"ACNAS000\",\"ECO\",\"AC\")";

                m_mapBMCode["ID_FTAC_COUNTRY_SEC"] = $"{CmdGL_AC_BMRK}(\"CTRY\",\"{SEC}\",\"AC\")";
                m_mapBMCode["ID_FTGAC_SEC"] = $"{CmdGL_AC_BMRK}(\"GEISAC00\",\"{SEC}\",\"AC\")";
                m_mapBMCode["ID_FTAC_AP_SEC"] = $"{CmdGL_AC_BMRK}(\"ACAPS000\",\"{SEC}\",\"AC\")";
                m_mapBMCode["ID_FTAC_AP_X_JP_SEC"] = $"{CmdGL_AC_BMRK}(\"ACPACXJP\",\"{SEC}\",\"AC\")";
                m_mapBMCode["ID_FTAC_EMERG_SEC"] = $"{CmdGL_AC_BMRK}(\"ACALLE00\",\"{SEC}\",\"AC\")";
                m_mapBMCode["ID_FTAC_EUR_SEC"] = $"{CmdGL_AC_BMRK}(\"ACEUR000\",\"{SEC}\",\"AC\")";
                m_mapBMCode["ID_FTAC_NAMERICA_SEC"] = $"{CmdGL_AC_BMRK}(\"ACNAS000\",\"{SEC}\",\"AC\")";
            }

            // The three country entries call CmdGL_BMRK while the other eighteen call
            // CmdGL_SC_BMRK; all 21 pass "SC" as the third argument.
            if (m_bFTGSmallCapAccess)
            {
                m_mapBMCode["ID_FTSC_COUNTRY"] = $"{CmdGL_BMRK}(\"COUNTRY\",,\"SC\")";
                m_mapBMCode["ID_FTGSC_REG"] = $"{CmdGL_SC_BMRK}(\"GEISSC00\",,\"SC\")";
                m_mapBMCode["ID_FTSC_AP_REG"] = $"{CmdGL_SC_BMRK}(\"SCPACS00\",,\"SC\")";
                m_mapBMCode["ID_FTSC_AP_X_JP_REG"] = $"{CmdGL_SC_BMRK}(\"SCPACXJA\",,\"SC\")";
                m_mapBMCode["ID_FTSC_EMERG_REG"] = $"{CmdGL_SC_BMRK}(\"SCALLE00\",,\"SC\")";
                m_mapBMCode["ID_FTSC_EUR_REG"] = $"{CmdGL_SC_BMRK}(\"SCEURS00\",,\"SC\")";
                m_mapBMCode["ID_FTSC_EUR_X_UK_REG"] = $"{CmdGL_SC_BMRK}(\"SCEXUKS0\",,\"SC\")";

                m_mapBMCode["ID_FTSC_COUNTRY_GRP"] = $"{CmdGL_BMRK}(\"CTRY\",\"ECO\",\"SC\")";
                m_mapBMCode["ID_FTGSC_GRP"] = $"{CmdGL_SC_BMRK}(\"GEISSC00\",\"ECO\",\"SC\")";
                m_mapBMCode["ID_FTSC_AP_GRP"] = $"{CmdGL_SC_BMRK}(\"SCPACS00\",\"ECO\",\"SC\")";
                m_mapBMCode["ID_FTSC_AP_X_JP_GRP"] = $"{CmdGL_SC_BMRK}(\"SCPACXJA\",\"ECO\",\"SC\")";
                m_mapBMCode["ID_FTSC_EMERG_GRP"] = $"{CmdGL_SC_BMRK}(\"SCALLE00\",\"ECO\",\"SC\")";
                m_mapBMCode["ID_FTSC_EUR_GRP"] = $"{CmdGL_SC_BMRK}(\"SCEURS00\",\"ECO\",\"SC\")";
                m_mapBMCode["ID_FTSC_EUR_X_UK_GRP"] = $"{CmdGL_SC_BMRK}(\"SCEXUKS0\",\"ECO\",\"SC\")";

                m_mapBMCode["ID_FTSC_COUNTRY_SEC"] = $"{CmdGL_BMRK}(\"CTRY\",\"{SEC}\",\"SC\")";
                m_mapBMCode["ID_FTGSC_SEC"] = $"{CmdGL_SC_BMRK}(\"GEISSC00\",\"{SEC}\",\"SC\")";
                m_mapBMCode["ID_FTSC_AP_SEC"] = $"{CmdGL_SC_BMRK}(\"SCPACS00\",\"{SEC}\",\"SC\")";
                m_mapBMCode["ID_FTSC_AP_X_JP_SEC"] = $"{CmdGL_SC_BMRK}(\"SCPACXJA\",\"{SEC}\",\"SC\")";
                m_mapBMCode["ID_FTSC_EMERG_SEC"] = $"{CmdGL_SC_BMRK}(\"SCALLE00\",\"{SEC}\",\"SC\")";
                m_mapBMCode["ID_FTSC_EUR_SEC"] = $"{CmdGL_SC_BMRK}(\"SCEURS00\",\"{SEC}\",\"SC\")";
                m_mapBMCode["ID_FTSC_EUR_X_UK_SEC"] = $"{CmdGL_SC_BMRK}(\"SCEXUKS0\",\"{SEC}\",\"SC\")";
            }

            // Eight region codes times three forms give 24 keys. The level is written as the
            // literal "SECTOR" or "INDUSTRY" rather than the SEC or IND constants, and the plain
            // country-based entry passes "COUNTRY" as the region.
            if (m_bAggAccess)
            {
                m_mapBMCode["ID_AGG_COUNTRY"] = $"{CmdAttr_BMRK}(\"COUNTRY\")";
                m_mapBMCode["ID_AGG_SECTOR"] = $"{CmdAttr_BMRK}(\"COUNTRY\",\"SECTOR\")";
                m_mapBMCode["ID_AGG_INDUSTRY"] = $"{CmdAttr_BMRK}(\"COUNTRY\",\"INDUSTRY\")";

                m_mapBMCode["ID_AGG_WORLD"] = $"{CmdAttr_BMRK}(\"R1\")";
                m_mapBMCode["ID_AGG_WORLD_SECTOR"] = $"{CmdAttr_BMRK}(\"R1\",\"SECTOR\")";
                m_mapBMCode["ID_AGG_WORLD_INDUSTRY"] = $"{CmdAttr_BMRK}(\"R1\",\"INDUSTRY\")";

                m_mapBMCode["ID_AGG_ASIA_PAC"] = $"{CmdAttr_BMRK}(\"R2\")";
                m_mapBMCode["ID_AGG_ASIA_PAC_SEC"] = $"{CmdAttr_BMRK}(\"R2\",\"SECTOR\")";
                m_mapBMCode["ID_AGG_ASIA_PAC_IND"] = $"{CmdAttr_BMRK}(\"R2\",\"INDUSTRY\")";

                m_mapBMCode["ID_AGG_ASIA_PAC_EX_JP"] = $"{CmdAttr_BMRK}(\"A1\")";
                m_mapBMCode["ID_AGG_ASIA_PAC_EX_JP_SEC"] = $"{CmdAttr_BMRK}(\"A1\",\"SECTOR\")";
                m_mapBMCode["ID_AGG_ASIA_PAC_EX_JP_IND"] = $"{CmdAttr_BMRK}(\"A1\",\"INDUSTRY\")";

                m_mapBMCode["ID_AGG_EUROPE"] = $"{CmdAttr_BMRK}(\"R3\")";
                m_mapBMCode["ID_AGG_EUROPE_SECTOR"] = $"{CmdAttr_BMRK}(\"R3\",\"SECTOR\")";
                m_mapBMCode["ID_AGG_EUROPE_INDUSTRY"] = $"{CmdAttr_BMRK}(\"R3\",\"INDUSTRY\")";

                m_mapBMCode["ID_AGG_EUROPE_EX_UK"] = $"{CmdAttr_BMRK}(\"E1\")";
                m_mapBMCode["ID_AGG_EUROPE_EX_UK_SECTOR"] = $"{CmdAttr_BMRK}(\"E1\",\"SECTOR\")";
                m_mapBMCode["ID_AGG_EUROPE_EX_UK_INDUSTRY"] = $"{CmdAttr_BMRK}(\"E1\",\"INDUSTRY\")";

                m_mapBMCode["ID_AGG_NORDIC"] = $"{CmdAttr_BMRK}(\"S3\")";
                m_mapBMCode["ID_AGG_NORDIC_SECTOR"] = $"{CmdAttr_BMRK}(\"S3\",\"SECTOR\")";
                m_mapBMCode["ID_AGG_NORDIC_INDUSTRY"] = $"{CmdAttr_BMRK}(\"S3\",\"INDUSTRY\")";

                m_mapBMCode["ID_AGG_NAMERICA"] = $"{CmdAttr_BMRK}(\"R4\")";
                m_mapBMCode["ID_AGG_NAMERICA_SECTOR"] = $"{CmdAttr_BMRK}(\"R4\",\"SECTOR\")";
                m_mapBMCode["ID_AGG_NAMERICA_INDUSTRY"] = $"{CmdAttr_BMRK}(\"R4\",\"INDUSTRY\")";
            }

            // Each call takes five arguments: region, size, breakdown, "EUR" and "PRICE". The _REG
            // entries leave the third argument empty, while "IS", "MS" and "ES" match the _SEC,
            // _SUPSEC and _IND key suffixes. The block writes 21 keys; not every region and size
            // has all four forms.
            if (m_bSTOXXAccess)
            {
                m_mapBMCode["ID_STOXX_EUROPE_TMI_REG"] = $"{CmdSTOXX}(\"EUROPE\",\"TMI\",,\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EUROPE_TMI_SEC"] = $"{CmdSTOXX}(\"EUROPE\",\"TMI\",\"IS\",\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EUROPE_TMI_SUPSEC"] = $"{CmdSTOXX}(\"EUROPE\",\"TMI\",\"MS\",\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EUROPE_TMI_IND"] = $"{CmdSTOXX}(\"EUROPE\",\"TMI\",\"ES\",\"EUR\",\"PRICE\")";

                m_mapBMCode["ID_STOXX_EUROPE_600_REG"] = $"{CmdSTOXX}(\"EUROPE\",\"600\",,\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EUROPE_600_SUPSEC"] = $"{CmdSTOXX}(\"EUROPE\",\"600\",\"MS\",\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EUROPE_600_IND"] = $"{CmdSTOXX}(\"EUROPE\",\"600\",\"ES\",\"EUR\",\"PRICE\")";

                m_mapBMCode["ID_STOXX_EURO_TMI_REG"] = $"{CmdSTOXX}(\"EURO\",\"TMI\",,\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EURO_TMI_SEC"] = $"{CmdSTOXX}(\"EURO\",\"TMI\",\"IS\",\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EURO_TMI_SUPSEC"] = $"{CmdSTOXX}(\"EURO\",\"TMI\",\"MS\",\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EURO_TMI_IND"] = $"{CmdSTOXX}(\"EURO\",\"TMI\",\"ES\",\"EUR\",\"PRICE\")";

                m_mapBMCode["ID_STOXX_EURO_600_REG"] = $"{CmdSTOXX}(\"EURO\",\"600\",,\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EURO_600_SUPSEC"] = $"{CmdSTOXX}(\"EURO\",\"600\",\"MS\",\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EURO_600_IND"] = $"{CmdSTOXX}(\"EURO\",\"600\",\"ES\",\"EUR\",\"PRICE\")";

                m_mapBMCode["ID_STOXX_EUROPE_XUK_TMI_REG"] = $"{CmdSTOXX}(\"EUXUK\",\"TMI\",,\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EUROPE_XUK_TMI_SUPSEC"] = $"{CmdSTOXX}(\"EUXUK\",\"TMI\",\"MS\",\"EUR\",\"PRICE\")";

                m_mapBMCode["ID_STOXX_EUROPE_XUK_600_REG"] = $"{CmdSTOXX}(\"EUXUK\",\"600\",,\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_EUROPE_XUK_600_SUPSEC"] = $"{CmdSTOXX}(\"EUXUK\",\"600\",\"MS\",\"EUR\",\"PRICE\")";

                m_mapBMCode["ID_STOXX_NOR_TMI_REG"] = $"{CmdSTOXX}(\"NORD\",\"TMI\",,\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_NOR_TMI_SUPSEC"] = $"{CmdSTOXX}(\"NORD\",\"TMI\",\"MS\",\"EUR\",\"PRICE\")";
                m_mapBMCode["ID_STOXX_NOR_TMI_IND"] = $"{CmdSTOXX}(\"NORD\",\"TMI\",\"ES\",\"EUR\",\"PRICE\")";
            }

            // These values are literal strings, not interpolated, and name FG_BENCHMARK_LOOKUP
            // directly with single-quoted arguments. Eight codes times three levels give 24 keys,
            // with 'ONE', 'TWO' and 'THREE' going to the _SEC, _SUB and _IND suffixes.
            if (m_bRUSSAccess)
            {
                m_mapBMCode["ID_RUSS_1000_SEC"] = "FG_BENCHMARK_LOOKUP('R.1000','ONE')";
                m_mapBMCode["ID_RUSS_1000_SUB"] = "FG_BENCHMARK_LOOKUP('R.1000','TWO')";
                m_mapBMCode["ID_RUSS_1000_IND"] = "FG_BENCHMARK_LOOKUP('R.1000','THREE')";
                m_mapBMCode["ID_RUSS_2000_SEC"] = "FG_BENCHMARK_LOOKUP('R.2000','ONE')";
                m_mapBMCode["ID_RUSS_2000_SUB"] = "FG_BENCHMARK_LOOKUP('R.2000','TWO')";
                m_mapBMCode["ID_RUSS_2000_IND"] = "FG_BENCHMARK_LOOKUP('R.2000','THREE')";
                m_mapBMCode["ID_RUSS_2500_SEC"] = "FG_BENCHMARK_LOOKUP('R.2500','ONE')";
                m_mapBMCode["ID_RUSS_2500_SUB"] = "FG_BENCHMARK_LOOKUP('R.2500','TWO')";
                m_mapBMCode["ID_RUSS_2500_IND"] = "FG_BENCHMARK_LOOKUP('R.2500','THREE')";
                m_mapBMCode["ID_RUSS_3000_SEC"] = "FG_BENCHMARK_LOOKUP('R.3000','ONE')";
                m_mapBMCode["ID_RUSS_3000_SUB"] = "FG_BENCHMARK_LOOKUP('R.3000','TWO')";
                m_mapBMCode["ID_RUSS_3000_IND"] = "FG_BENCHMARK_LOOKUP('R.3000','THREE')";
                m_mapBMCode["ID_RUSS_MID_SEC"] = "FG_BENCHMARK_LOOKUP('R.MID','ONE')";
                m_mapBMCode["ID_RUSS_MID_SUB"] = "FG_BENCHMARK_LOOKUP('R.MID','TWO')";
                m_mapBMCode["ID_RUSS_MID_IND"] = "FG_BENCHMARK_LOOKUP('R.MID','THREE')";
                m_mapBMCode["ID_RUSS_SMALL_SEC"] = "FG_BENCHMARK_LOOKUP('R.3XSP5','ONE')";
                m_mapBMCode["ID_RUSS_SMALL_SUB"] = "FG_BENCHMARK_LOOKUP('R.3XSP5','TWO')";
                m_mapBMCode["ID_RUSS_SMALL_IND"] = "FG_BENCHMARK_LOOKUP('R.3XSP5','THREE')";
                m_mapBMCode["ID_RUSS_T200_SEC"] = "FG_BENCHMARK_LOOKUP('R.T200','ONE')";
                m_mapBMCode["ID_RUSS_T200_SUB"] = "FG_BENCHMARK_LOOKUP('R.T200','TWO')";
                m_mapBMCode["ID_RUSS_T200_IND"] = "FG_BENCHMARK_LOOKUP('R.T200','THREE')";
                m_mapBMCode["ID_RUSS_T50_SEC"] = "FG_BENCHMARK_LOOKUP('R.T50','ONE')";
                m_mapBMCode["ID_RUSS_T50_SUB"] = "FG_BENCHMARK_LOOKUP('R.T50','TWO')";
                m_mapBMCode["ID_RUSS_T50_IND"] = "FG_BENCHMARK_LOOKUP('R.T50','THREE')";
            }

            // This is tested separately from m_bRUSSAccess, so these six keys can be present even
            // when the 24 above are not.
            if (m_bRUSSMicroAccess)
            {
                m_mapBMCode["ID_RUSS_3000E_SEC"] = "FG_BENCHMARK_LOOKUP('R.3000E','ONE')";
                m_mapBMCode["ID_RUSS_3000E_SUB"] = "FG_BENCHMARK_LOOKUP('R.3000E','TWO')";
                m_mapBMCode["ID_RUSS_3000E_IND"] = "FG_BENCHMARK_LOOKUP('R.3000E','THREE')";
                m_mapBMCode["ID_RUSS_MICRO_SEC"] = "FG_BENCHMARK_LOOKUP('R.MICRO','ONE')";
                m_mapBMCode["ID_RUSS_MICRO_SUB"] = "FG_BENCHMARK_LOOKUP('R.MICRO','TWO')";
                m_mapBMCode["ID_RUSS_MICRO_IND"] = "FG_BENCHMARK_LOOKUP('R.MICRO','THREE')";
            }

            // Four entries with single-quoted arguments. The level is the literal 'IG' rather than
            // the INDG constant, so ID_ASX_300_IG gives CE_ASX_BMRK_LOOKUP('300','IG').
            if (m_bSPASXAccess)
            {
                m_mapBMCode["ID_ASX_200_SEC"] = $"{CmdASX_BMRK}('200','SEC')";
                m_mapBMCode["ID_ASX_200_IG"] = $"{CmdASX_BMRK}('200','IG')";
                m_mapBMCode["ID_ASX_300_SEC"] = $"{CmdASX_BMRK}('300','SEC')";
                m_mapBMCode["ID_ASX_300_IG"] = $"{CmdASX_BMRK}('300','IG')";
            }

            // Both flags must be set. The overall entry uses an empty argument list, e.g.
            // LB_GENERIC_MUNI_IC_MAP(), while the CpSv overall entries below pass 0.
            if ((m_bAccMuni) && (m_bAccMuniBarclays))
            {
                m_mapBMCode["ID_MUNI_BARCLAY_OVERALL"] = $"{CmdMUNIS}()";
                m_mapBMCode["ID_MUNI_BARCLAY_RATING"] = $"{CmdMUNIS}(\"RATING\")";
                m_mapBMCode["ID_MUNI_BARCLAY_MATURITY"] = $"{CmdMUNIS}(\"MATURITY\")";
                m_mapBMCode["ID_MUNI_BARCLAY_STATE"] = $"{CmdMUNIS}(\"STATE\")";
            }

            // m_bAccCpSv gates every provider block below. m_bAccCpSvRatings only adds rating keys
            // inside a provider block that is already enabled, so the Barclays block writes four
            // keys with ratings and three without.
            if (m_bAccCpSv)
            {
                if (m_bAccCpSvBarclays)
                {
                    // The overall form passes the bare number 0, giving LB_GENERIC_IC_MAP(0); the
                    // other forms pass a quoted grouping keyword.
                    m_mapBMCode["ID_CPSV_BARCLAY_OVERALL"] = $"{CmdCpSvLB}(0)";
                    m_mapBMCode["ID_CPSV_BARCLAY_MATURITY"] = $"{CmdCpSvLB}(\"MATURITY\")";
                    if (m_bAccCpSvRatings)
                    {
                        m_mapBMCode["ID_CPSV_BARCLAY_RATING"] = $"{CmdCpSvLB}(\"RATING\")";
                    }
                    m_mapBMCode["ID_CPSV_BARCLAY_COUNTRY"] = $"{CmdCpSvLB}(\"COUNTRY\")";
                }
                if (m_bAccCpSvBofA)
                {
                    m_mapBMCode["ID_CPSV_BOFA_OVERALL"] = $"{CmdCpSvML}(0)";
                    m_mapBMCode["ID_CPSV_BOFA_MATURITY"] = $"{CmdCpSvML}(\"MATURITY\")";
                    if (m_bAccCpSvRatings)
                    {
                        m_mapBMCode["ID_CPSV_BOFA_RATING"] = $"{CmdCpSvML}(\"RATING\")";
                    }
                }
                if (m_bAccCpSvCiti)
                {
                    m_mapBMCode["ID_CPSV_CITI_OVERALL"] = $"{CmdCpSvSB}(0)";
                    m_mapBMCode["ID_CPSV_CITI_MATURITY"] = $"{CmdCpSvSB}(\"MATURITY\")";
                    if (m_bAccCpSvRatings)
                    {
                        m_mapBMCode["ID_CPSV_CITI_RATING"] = $"{CmdCpSvSB}(\"RATING\")";
                    }
                }
                // This provider block has no ratings-gated entries, so it always writes its four
                // keys when m_bAccCpSvJPM is set.
                if (m_bAccCpSvJPM)
                {
                    m_mapBMCode["ID_CPSV_JPM_OVERALL"] = $"{CmdCpSvJPM}(0)";
                    m_mapBMCode["ID_CPSV_JPM_MATURITY"] = $"{CmdCpSvJPM}(\"MATURITY\")";
                    m_mapBMCode["ID_CPSV_JPM_COUNTRY"] = $"{CmdCpSvJPM}(\"COUNTRY\")";
                    m_mapBMCode["ID_CPSV_JPM_COUNTRY_MAT"] = $"{CmdCpSvJPM}(\"COUNTRY_MATURITY\")";
                }
                // Writes six keys when ratings access is set and four otherwise; the country entry
                // is written after the ratings check either way.
                if (m_bAccCpSvIBOXX)
                {
                    m_mapBMCode["ID_CPSV_IBOXX_OVERALL"] = $"{CmdCpSvIBOXX}(0)";
                    m_mapBMCode["ID_CPSV_IBOXX_MATURITY"] = $"{CmdCpSvIBOXX}(\"MATURITY\")";
                    m_mapBMCode["ID_CPSV_IBOXX_COUNTRY_MAT"] = $"{CmdCpSvIBOXX}(\"COUNTRY_MATURITY\")";
                    if (m_bAccCpSvRatings)
                    {
                        m_mapBMCode["ID_CPSV_IBOXX_RATING_MAT"] = $"{CmdCpSvIBOXX}(\"RATING_MATURITY\")";
                        m_mapBMCode["ID_CPSV_IBOXX_RATING"] = $"{CmdCpSvIBOXX}(\"RATING\")";
                    }
                    m_mapBMCode["ID_CPSV_IBOXX_COUNTRY"] = $"{CmdCpSvIBOXX}(\"COUNTRY\")";
                }
            }

            // These last two m_mapBMCode entries are unconditional and use empty argument lists.
            m_mapBMCode["ID_CP_ADD_CMPNY_CP"] = $"{CmdComps}()";
            m_mapBMCode["ID_FI_MENU_TREASURY"] = $"{CmdTreasury}()";

            // The interpolated pieces are joined with +, which traces to VAR
            // EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP(PEXCHN);LIF(ISON_FI_TERMS,ML_GENERIC_IC_MAP(0),IF(EXCH=="SP50","SP50-SPX",EXCH))@LIF(ISON_MTM_TERMS,LBC_MUNI_IC_MAP(0),IF(ISON_PRICE,"SP50-SPX","181119")).
            // It is the only entry that uses FI_TRMS, MTM_TRMS, PRICE_CHNG and CmdMunisLBC.
            m_mapLMICode["GLB_PRICE"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                        $"LIF({FI_TRMS},{CmdCpSvML}(0),IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH)){AT_SIGN}" +
                                        $"LIF({MTM_TRMS},{CmdMunisLBC}(0)," +
                                        $"IF({PRICE_CHNG},\"SP50-SPX\",\"{WS_IND}\"))";
            // This is the shape most GLB_ entries share: bind EXCH from PEXCHN, swap "SP50" for
            // "SP50-SPX", then append @ and a fallback-position code. Here that code is also
            // "SP50-SPX", giving ...IF(EXCH=="SP50","SP50-SPX",EXCH)@"SP50-SPX".
            m_mapLMICode["GLB_COMPUSTAT"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                            $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"SP50-SPX\"";
            // A fixed entry with no exchange lookup; the stored text includes its own double
            // quotes, so the value is "R.1000" with the quote marks, eight characters long.
            m_mapLMICode["GLB_RUSSELL"] = "\"R.1000\"";
            m_mapLMICode["GLB_WORLDSCOPE"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                             $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"{WS_IND}\"";
            // From here on, entries built this way differ only in the quoted code after the @. To
            // add one, copy the two-line form and change that code.
            m_mapLMICode["GLB_MSCI"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                       $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"892400\"";
            m_mapLMICode["GLB_MSCI_US"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                          $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"SP50-SPX\"";
            m_mapLMICode["GLB_MSCI_REIT"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                            $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"03098210\"";
            m_mapLMICode["GLB_HSBC"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                       $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"JCSEAL\"";
            m_mapLMICode["GLB_HSBC_SMALL_EURO"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                                  $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"SMEURL\"";
            m_mapLMICode["GLB_IFC"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                      $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"IFCI100I\"";
            m_mapLMICode["GLB_FTSE_UK"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                          $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"180554\"";
            m_mapLMICode["GLB_FTSE_EUROTOP"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                               $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"188360\"";
            m_mapLMICode["GLB_FTSE_ALL_WORLD"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                                 $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"{WS_IND}\"";
            m_mapLMICode["GLB_FTSP_ACTUARIES"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                                 $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"{WS_IND}\"";
            m_mapLMICode["GLB_FTSE_XINHUA"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                              $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"160161\"";
            m_mapLMICode["GLB_FTSE_JSE"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                           $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"168636\"";
            m_mapLMICode["GLB_FTSE_4_GOOD"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                              $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"161415\"";
            m_mapLMICode["GLB_FTSE_EPRA"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                            $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"160364\"";
            m_mapLMICode["GLB_FTSE_GLOBAL_AC"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                                 $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"GEISAC00\"";
            m_mapLMICode["GLB_FTSE_GLOBAL_SC"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                                 $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"GEISSC00\"";
            // A fixed quoted code, unlike the neighbouring entries that first derive EXCH.
            m_mapLMICode["GLB_FTSE_NAREIT"] = "\"FNCOXXXX\"";
            m_mapLMICode["GLB_DJGI"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                       $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"DGW1DOWA\"";
            m_mapLMICode["GLB_SALOMON_EQ"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                             $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"SBBRWD\"";
            // A bare call followed by @ and a quoted code, traced as FGA_LOCAL_INDEX()@"SP50-SPX".
            // There is no VAR prefix.
            m_mapLMICode["GLB_AGGREGATES"] = $"{AGG_IDX_CODE}{AT_SIGN}\"SP50-SPX\"";
            // Fixed quoted codes. The $ prefix has no effect here because these strings contain no
            // interpolation holes.
            m_mapLMICode["GLB_LIPPER"] = $"\"SP50-SPX\"";
            m_mapLMICode["GLB_LEHMAN"] = $"\"SP50-SPX\"";
            m_mapLMICode["GLB_SALOMON_FI"] = $"\"SP50-SPX\"";
            m_mapLMICode["GLB_SP"] = $"\"SP50-SPX\"";
            m_mapLMICode["GLB_SP_ASX"] = $"\"ASX00051\"";
            m_mapLMICode["GLB_DJ_STOXX"] = $"\"175926\"";
            m_mapLMICode["GLB_TOKYO"] = $"\"180460\"";
            m_mapLMICode["GLB_TORONTO"] = $"\"168110\"";
            m_mapLMICode["GLB_JP_MORGAN"] = $"\"JPM00004\"";
            m_mapLMICode["GLB_SIX_NORDIC"] = $"\"188563\"";
            m_mapLMICode["GLB_SIX_SWEDISH"] = $"\"180825\"";
            m_mapLMICode["GLB_MERRILL_LYNCH"] = $"\"MLGBMI\"";
            // Built the same way as GLB_WORLDSCOPE, GLB_FTSE_ALL_WORLD and GLB_FTSP_ACTUARIES,
            // with WS_IND as the code after the @.
            m_mapLMICode["GLB_REUTERS_GLOBAL"] = $"VAR EXCH=P_EXCHANGE_NUM_TO_LOCAL_INDEX_MAP({EXCH});" +
                                                 $"IF(EXCH==\"SP50\",\"SP50-SPX\",EXCH){AT_SIGN}\"{WS_IND}\"";
            m_mapLMICode["GLB_RNI"] = $"\"RQT00008\"";

            // Every key in this block maps to the same quoted LOC_EXCH_IND value, "990100".
            // GLB_MERRILL_LYNCH was already written above; if the map's indexer replaces on
            // assignment, this later value is the one that remains.
            m_mapLMICode["GLB_LOC_EXCH_CONST"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_MERRILL_LYNCH"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_FTSE_MULTI"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_IBOXX"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_FTSE_GOLD"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_UBS_AUST"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_FTSE_RAFI"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_SWISS_BOND"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_SP_GLOBAL"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_EUROMTS"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_FTSE_GWA"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_FTSE_WHOLE"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_KLD"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_UOB"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_FE_AGGS"] = $"\"{LOC_EXCH_IND}\"";
            m_mapLMICode["GLB_RUSSELL_GLOBAL"] = $"\"{LOC_EXCH_IND}\"";
        }
    }
}
