using System;
using System.Collections.Generic;
using System.Linq;
using EvtaTra.Utilities;
using DMUtilities;
using SDMUtilities.Models;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// Stores the last opened local files shown up in command bar Open Local Files item. Entries are in descending order in fact.
    /// </summary>
    public class LastOpenedLocalFiles : List<DocumentSignature>
    {
        // We limit the max count to 3
        private const int MaxNumberOfEntries = 3;

        /// <summary>
        /// Mapping from path to entry so that we are able to search fast when recording a new file.
        /// </summary>
        private readonly Dictionary<string, DocumentSignature> _pathEntryMapping = new Dictionary<string, DocumentSignature>();

        private static LastOpenedLocalFiles _records;

        public static LastOpenedLocalFiles Instance
        {
            get
            {
                _records = _records ?? LoadRecords();
                return _records;
            }
        }

        private static LastOpenedLocalFiles LoadRecords()
        {
            var settings = AppEnvironment.Instance.SettingsViewModel;
            string xml = settings.LastOpenedLocalFilesString;
            var result = new LastOpenedLocalFiles();

            if (!string.IsNullOrEmpty(xml))
            {
                // Deserialize the XML to the local record list.
                LastOpenedLocalFiles records = XmlHelper.LoadFromXml<LastOpenedLocalFiles>(xml);

                // filter in supported files
                if (records != null)
                    foreach (var record in records)
                        if (IsSupportedFileExtension(record.Url))
                            result.Add(record);
            }

            result.GeneratePathEntryMapping();

            return result;
        }

        /// <summary>
        /// Record the document
        /// </summary>
        /// <param name="docDefn">Document definition. It must be local file</param>
        public void RecordDocument(IDocumentDefinition docDefn)
        {
            if (!IsSupportedFileExtension(docDefn.Url))
                return;

            // The document should always be local
            if (!docDefn.IsLocal)
            {
                Logger.LogWarning("Only local document should be recorded here. The request will get ignored");
                return;
            }

            var mutableDocDefn = docDefn as MutableDocumentDefinition;
            if (mutableDocDefn == null)
            {
                Logger.LogError("Failed to cast the document definition to a mutable one. Something is wrong here.");
                return;
            }

            RecordDocument(new DocumentSignature(mutableDocDefn));
        }

        private void RecordDocument(DocumentSignature docDefn)
        {
            var path = docDefn.Url;
            if (_pathEntryMapping.ContainsKey(path)) //Check if we already record the document
            {
                var existingEntry = _pathEntryMapping[path];
                _pathEntryMapping.Remove(path); // Clean out the path to entry mapping for later add.
                Remove(existingEntry); // Remove the exist entry for later add
            }
            else if (Count >= MaxNumberOfEntries) // if we are unable to find the existing entry, we need to check if we have exceeded the maximum number of entries. If yes remove the one at the end.
            {
                var lastEntry = this[Count - 1];
                _pathEntryMapping.Remove(lastEntry.Url);
                RemoveAt(Count - 1);
            }

            // add the signature of the document to the first.
            Insert(0, docDefn);
            _pathEntryMapping.Add(docDefn.Url, docDefn);
            Save();
        }

        /// <summary>
        /// Serializing the object to the settings
        /// </summary>
        private void Save()
        {
            AppEnvironment.Instance.SettingsViewModel.LastOpenedLocalFilesString = XmlHelper.ToXmlString(this);
        }

        /// <summary>
        /// Because the object read from serialization only contains list object, we need to generate the path entry mapping here.
        /// </summary>
        private void GeneratePathEntryMapping()
        {
            foreach (var entry in this)
                if (_pathEntryMapping.ContainsKey(entry.Url))
                    Logger.LogWarning("Found two entries with same URL.");
                else
                    _pathEntryMapping.Add(entry.Url, entry);
        }

        private static bool IsSupportedFileExtension(string fileUrl)
        {
            return Enum.GetValues(typeof(SupportedFileExtensions)).Cast<SupportedFileExtensions>().ToList().Any(x => fileUrl.EndsWith(x.ToString(), true, null));
        }
    }
}
