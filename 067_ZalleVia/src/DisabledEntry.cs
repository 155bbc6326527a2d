/*
 * Holds one resiliency registry value that names a known add-in: the key name, the value name, the
 * raw bytes, and the decoded path and description. The constructor builds a ParsedAppInfo from the
 * key name and the path. ToString, AppIdForHistory, AddinFilename and WriteToUsageLog all read
 * from that parsed object rather than the raw fields. The members are virtual, so a subclass can
 * replace them.
 */
#region Using Directives

using Microsoft.Win32;

using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.TerminationLogging;

#endregion

namespace ZalleVia
{
    public class DisabledEntry
    {
        private readonly string _keyName;
        private readonly string _addinDescription;
        private readonly string _addinPathAndFilename;
        private readonly byte[] _disabledItemData;
        private readonly string _regValueName;
        private readonly ParsedAppInfo _parsed;

        public DisabledEntry(RegistryKey regLocation, string regValueName, byte[] disabledItemData, string addinPathAndFilename, string addinDescription)
        {
            _keyName = regLocation.Name;
            _regValueName = regValueName;
            _disabledItemData = disabledItemData;
            _addinPathAndFilename = addinPathAndFilename;
            _addinDescription = addinDescription;
            // Parsing happens once here; every later accessor reuses the result.
            _parsed = new ParsedAppInfo(_keyName, _addinPathAndFilename);
        }

        /// <summary>
        /// empty-map constructor, for testing only
        /// </summary>
        internal DisabledEntry()
        {
            // Only _parsed is set here, so the other fields stay null and ToString shows an empty
            // path after the product name.
            _parsed = new ParsedAppInfo();
        }

        public override string ToString()
        {
            return $"{_parsed.FullProductName}: {_addinPathAndFilename}";
        }

        public virtual void WriteToUsageLog(ActionName action)
        {
            UsageLogger.Log(action, _parsed);
        }

        public virtual string AppIdForHistory
        {
            get { return _parsed.FullProductName; }
        }

        public virtual string AddinFilename
        {
            get { return _parsed.AddinFilename; }
        }
    }
}
