/*
 * Splits an Office add-in registry key name and add-in path into version, product and file
 * details, and maps major version numbers to release years for display. The Office version name is
 * fetched lazily through OfficeVersionName on first read and then cached.
 */
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using BelreVo.Utilities.Atlas;
using Microsoft.Win32;

namespace ZalleVia
{
    public class ParsedAppInfo
    {
        string _officeProductName; // don't access directly, always use OfficeProductname property, will handle lazy initialization
        static Dictionary<string, string> OfficeVersions = new Dictionary<string, string>
        {
            {"11", "2003"},
            {"12", "2007"},
            {"14", "2010"},
            {"15", "2013"},
            {"16", "2016"},
        };

        public ParsedAppInfo(string regKeyName, string addinPathAndFilename)
        {
            // For a key name containing 16.0\Excel, group 1 is 16 and group 2 is Excel, giving
            // AppVersion 16.0, AppName Microsoft Excel and FullProductName Excel 2016; with no
            // match both groups are empty, so AppVersion becomes .0.
            var match = Regex.Match(regKeyName, @"([0-9]+)\.0\\([^\\]+)");
            var groups = match.Groups;
            string majorVersion = groups[1].Value;
            string officeProductName = groups[2].Value;
            // The Path calls below always get a non-empty path; a value such as C:\a\b.xll yields
            // AddinFilename b.xll and AddinPath C:\a.
            string addinPathAndFilenameToUseOrBackslashForNoPath = string.IsNullOrEmpty(addinPathAndFilename) ? @"\" : addinPathAndFilename;

            AppVersion = majorVersion + ".0";
            AppName = "Microsoft " + officeProductName;
            AddinFilename = Path.GetFileName(addinPathAndFilenameToUseOrBackslashForNoPath);
            
            string path = Path.GetDirectoryName(addinPathAndFilenameToUseOrBackslashForNoPath);
            AddinPath = path;

            FullProductName = officeProductName + " " + UserFriendlyProductVersion(majorVersion);
        }

        public ParsedAppInfo()
        {
            
        }

        /// <summary>
        /// Any exception from the lookup is logged and turned into an empty string, which the
        /// property then caches, so a failed lookup is not retried.
        /// </summary>
        string getOfficeVersionName()
        {
            try
            {
                return OfficeVersionName.GetOfficeVersionName(AppVersion);
            }
            catch (System.Exception e)
            {
                Log.Error(e);
                return "";
            }
        }
        
// OfficeProductName lazy loads the registry query, which might take time in legitimate error cases, so don't 
// access it in this class's constructor. Callers should access it instead.

        public string OfficeProductName
        {
            get
            {
                if (_officeProductName == null)
                {
                    _officeProductName = getOfficeVersionName();
                }
                return _officeProductName;
            }
        }

        public string AppVersion { get; }
        public string AppName { get; }
        public string FullProductName { get; }
        public string AddinFilename { get; }
        public string AddinPath { get; }


        /// <summary>
        /// Unknown major versions pass through unchanged, so 17 stays 17 instead of becoming a
        /// year.
        /// </summary>
        static string UserFriendlyProductVersion(string numberedVersion)
        {
            string outputString;
            if (!OfficeVersions.TryGetValue(numberedVersion, out outputString))
            {
                return numberedVersion;
            }
            return outputString;
        }
    }
}
