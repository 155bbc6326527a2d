/*
 * Keeps a lazily created, process-wide list of visited documents with one entry per URL, exposed
 * as an observable collection. SetHistoryRecord ignores definitions lacking a URL or title. It
 * replaces any earlier entry with the same URL so the newest one moves to the end. It leaves out
 * pages whose history URL contains the configured homepage address.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using BelreVo.SDM.WPF.Model.General;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Manager
{
    public class NavigationHistoryManager
    {
        private static NavigationHistoryManager _instance;
        private readonly Dictionary<string, IDocumentDefinition> _urlEntryMapping;

        public NavigationHistoryManager()
        {
            _urlEntryMapping = new Dictionary<string, IDocumentDefinition>();
            Histories = new ObservableCollection<IDocumentDefinition>();
         }

        public static NavigationHistoryManager Instance
        {
            get
            {
                if (_instance != null) return _instance;
                Initialize();

                return _instance;
            }
        }

        public static bool IsInitialized => _instance != null;

        public static void Initialize()
        {
            // Calling Initialize again keeps the existing instance.
            _instance = _instance ?? new NavigationHistoryManager();
        }

        public ObservableCollection<IDocumentDefinition> Histories { get; set; }

        public void SetHistoryRecord(IDocumentDefinition documentDefinition)
        {
            if (String.IsNullOrWhiteSpace(documentDefinition.Url) || String.IsNullOrWhiteSpace(documentDefinition.Title)) return;

            if (_urlEntryMapping.ContainsKey(documentDefinition.Url))
            {
                IDocumentDefinition existingDoc = _urlEntryMapping[documentDefinition.Url];
                _urlEntryMapping.Remove(documentDefinition.Url);
                Histories.Remove(existingDoc);
            }

            _urlEntryMapping.Add(documentDefinition.Url, documentDefinition);
            IDocumentDefinition newDoc = _urlEntryMapping[documentDefinition.Url];

            // Example: visiting A, then B, then A again removes A's old entry and re-adds it,
            // giving B, A. A homepage page is stored in the dictionary but never added to
            // Histories.
            if (!Histories.Contains(newDoc) && !newDoc.NavigationHistoryUrl.Contains(AppEnvironment.Instance.SettingsViewModel.HomepageAddress))
            {
                Histories.Add(newDoc);
            }
        }
    }
}
