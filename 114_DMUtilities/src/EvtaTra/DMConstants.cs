/*
 * Holds shared string constants: default search keyword lists, link class markers, registry and
 * online settings keys, and folder and file names. The registry paths are joined at compile time
 * from a hive name, RalroMexRegKeyPrefix and a product key. The folder paths are chained with
 * Path.Combine from ProgramDir() down to the icon file. The key property decodes its base64
 * constant again on every read.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Text;

namespace EvtaTra
{
    /// <summary>
    /// Some constants used in various places in the Document Manager
    /// </summary>
    public static class DMConstants
    {
        /// <summary>
        /// Builds a new array on every read, so a caller that edits the returned array does not
        /// change what the next caller gets; DefaultParagraphSearches works the same way.
        /// </summary>
        public static string[] DefaultTableSearches
        {
            get
            {
                return new String[] { "adjustments", "analysis", "balance", "cash", "comp", "consolidated", "earnings", "estimate", "financials", "income", "league", "market", "model", "rank", "result", "revenue", "segment", "share", "statement", "table", "valuation" };
            }
        }

        public static string[] DefaultParagraphSearches
        {
            get
            {
                return new string[] { "extraordinary", "unusual", "non-recurring", "discontinued", "one time", "one-time", "onetime", "sale", "merger", "acquisition", "divestiture", "severance", "goodwill" };
            }
        }

        public const string HTML_TEXT_RANGE_MOVE_UNIT_CHARACTER = "character";

        public const string ContextLinkClassIndicator = "*";
        public const string LimboLinkClassIndicator = "?";
        public const string NormalLinkClassIndicator = "";


        /// <summary>
        /// Full registry path including the HKEY_CURRENT_USER root, whereas SdmOnlineKey and
        /// SdmOnlineUserSettingsKey use forward slashes and no hive.
        /// </summary>
        public const string SdmRegKeyPrefix = "HKEY_CURRENT_USER\\SOFTWARE\\BelreVo\\RalroMex\\SourceDocumentManager";

        public const string SdmOnlineKey = "RalroMex/SourceDocumentManager";
        public const string SdmOnlineUserSettingsKey = "RalroMex/SourceDocumentManager/UserSettings";

        /// <summary>
        /// Formula-style references, each made of a bracketed workbook name, a sheet name and an
        /// absolute cell range; the second has spaces inside the brackets.
        /// </summary>
        public const string TRICKY_RANGE1 = "=[Book1]Sheet1!$A$1:$D$1";
        public const string TRICKY_RANGE2 = "=[Modeling Tools Example]Sheet1!$A$1:$D$1";

        public const string HKCUPrefix = "HKEY_CURRENT_USER";
        public const string HKLMPrefix = "HKEY_LOCAL_MACHINE";

        const string Base64EncryptionKey = "";
        public static string DMEncryptionKey
        {
            get
            {
                // Turns the base64 constant into bytes and reads them as Windows-1252 text, a
                // single-byte code page, so each byte becomes one character.
                return Encoding.GetEncoding(1252).GetString(Convert.FromBase64String(Base64EncryptionKey));
            }
        }

        public const string DMRegGlobalMsgBoxSilent = "EnableSilentMode";


        public const string RalroMexFolderName = "RalroMex";
        public const string RalroMexImageFolderName = "Images";
        public const string RalroMexCommonFolderName = "Common";
        public const string RalroMexRegistry = "Registry";
        public const string BelreVoIconFileName = "BelreVo.ico";

        // RalroMex Registry Keys
        public const string RalroMexRegCommonProductKeyName = "Common";


        public const string RalroMexRegKeyPrefix = "\\SOFTWARE\\BelreVo\\RalroMex";
        /// <summary>
        /// Joined at compile time as hive name, RalroMexRegKeyPrefix, a backslash and
        /// RalroMexRegCommonProductKeyName; the HKLM variant below differs only in the hive.
        /// </summary>
        public const string RalroMexCommonRegKeyPrefixHkcu = "HKEY_CURRENT_USER" + RalroMexRegKeyPrefix + "\\" + RalroMexRegCommonProductKeyName;
        public const string RalroMexCommonRegKeyPrefixHklm = "HKEY_LOCAL_MACHINE" + RalroMexRegKeyPrefix + "\\" + RalroMexRegCommonProductKeyName;



        public static string BelreVoDir()
        {
            return FileLocations.BelreVoDir;
        }

        public static string ProgramDir() => FileLocations.ProgramDir;


        /// <summary>
        /// Each folder method builds on the one before: ProgramDir() plus RalroMexFolderName, then
        /// RalroMexCommonFolderName, then RalroMexImageFolderName, then the icon file name, so
        /// renaming one folder moves every path below it.
        /// </summary>
        public static string RalroMexRootPath()
        {
            return System.IO.Path.Combine(ProgramDir(), RalroMexFolderName);
        }

        public static string RalroMexCommonFolderPath()
        {
            return System.IO.Path.Combine(RalroMexRootPath(), RalroMexCommonFolderName);
        }

        public static string RalroMexImageFolderPath()
        {
            return System.IO.Path.Combine(RalroMexCommonFolderPath(), RalroMexImageFolderName);
        }
        public static string BelreVoIconFilePath()
        {
            return System.IO.Path.Combine(RalroMexImageFolderPath(), BelreVoIconFileName);
        }







    }
}
