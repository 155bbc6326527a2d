/*
 * Fetches insert tab info through the insert_tab_info request and turns its flat source entries,
 * each with a depth Level, into Source trees. FQL sources are converted and flagged as FQL;
 * screening sources, when present, are converted with the same descriptions, flagged as screening
 * and merged by name into the FQL tree level by level. Any exception along the way is logged and
 * the partly filled InsertTabInfo is returned.
 */
using System;
using System.Collections.Generic;
using BelreVo.TaskPane.FuelService.Models;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.FuelService.Services
{
    public static class InsertTabInfoService
    {
        public class InsertTabInfoArgsBase : ServiceArgsBase
        {
            public InsertTabInfoArgsBase(string appName) : base(ServiceVersion.TaskPaneService)
            {
                AppName = appName;
                IncludeScreening = true;
            }

            public bool IncludeScreening { get; set; }

            public string AppName { get; set; }
        }

        /// <summary>
        /// A null reply is replaced by a new InsertTabInfo, which still goes through conversion;
        /// forceRefresh goes straight to ServiceRequest.
        /// </summary>
        internal static InsertTabInfo GetInsertTabInfo(InsertTabInfoArgsBase infoArgs, bool forceRefresh)
        {
            var service = new InsertTabInfo();
            try
            {
                var response = ServiceManager.ServiceRequest("insert_tab_info", infoArgs, forceRefresh);
                var incomingService = JsonConvert.DeserializeObject<InsertTabInfo>(response);

                if (incomingService != null)
                {
                    service = incomingService;
                }

                ConvertSourceList(service.Sources, service.SourceDescriptions, out SourceList sourceList);
                service.SourceList = sourceList;

                foreach (var source in service.SourceList.Sources)
                {
                    source.RecursivelySetIsFql(true);
                }

                if (service.ScreeningSources != null)
                {
                    ConvertSourceList(service.ScreeningSources, service.SourceDescriptions, out SourceList screeningSourceList);
                    foreach (var source in screeningSourceList.Sources)
                    {
                        source.RecursivelySetIsScreening(true);
                    }
                    MergeScreeningSourcesIntoFqlSources(service.SourceList.Sources, screeningSourceList.Sources);
                }
            }
            catch (Exception exception)
            {
                ServiceManager.LogException(exception);
            }

            return service;
        }

        /// <summary>
        /// Entries must come depth-first, top entries at Level 1, never more than one level deeper
        /// than the entry before. For Levels 1, 2, 2, 1: the first hangs under AllSources, the
        /// second under the first, the third beside the second, and the fourth climbs back to
        /// AllSources. A null input yields a new, untouched SourceList.
        /// </summary>
        internal static void ConvertSourceList(List<SourceEntry> input, Dictionary<string, string> descriptions, out SourceList output)
        {
            var sourceList = new SourceList();
            if (input != null)
            {
                sourceList.Sources.Clear();
                var level = 0;

                var parent = sourceList.AllSources;

                foreach (var entry in input)
                {
                    // A non-null descriptions dictionary overrides each entry's own Description
                    // and must contain every entry name, or the indexer throws
                    // KeyNotFoundException.
                    var tempSource = new Source
                    {
                        Name = entry.Name,
                        Description = descriptions == null ? entry.Description : descriptions[entry.Name],
                        Enabled = !entry.Unchecked
                    };

                    if (entry.Level == level + 1)
                    {
                        tempSource.Parent = parent;
                        level++;
                    }
                    else if (entry.Level == level)
                    {
                        tempSource.Parent = parent.Parent;
                    }
                    else if (entry.Level < level)
                    {
                        // Starts at the previous source's parent and climbs once per level
                        // dropped: from Level 3 back to 1 it climbs two more steps, reaching
                        // AllSources.
                        var temporary = parent.Parent;
                        for (; entry.Level < level; level--)
                        {
                            temporary = temporary.Parent;
                        }

                        tempSource.Parent = temporary;
                    }

                    tempSource.Parent.SubSources.Add(tempSource);
                    parent = tempSource;
                }
            }

            output = sourceList;
        }

        /// <summary>
        /// Merges in place, keeping both orders: screening-only sources are inserted ahead of the
        /// FQL source reached when they lead the screening list, shared names are flagged screening
        /// with children merged recursively, leftovers are appended. Names must be unique in each
        /// list, since Dictionary.Add throws on duplicates; the screening list is drained.
        /// </summary>
        private static void MergeScreeningSourcesIntoFqlSources(List<Source> fql, List<Source> screening)
        {
            if (screening.Count == 0)
            {
                return;
            }

            var fqlLookup = new Dictionary<string, Source>();
            foreach (var source in fql)
            {
                fqlLookup.Add(source.Name, source);
            }

            var screeningLookup = new Dictionary<string, Source>();
            foreach (var source in screening)
            {
                screeningLookup.Add(source.Name, source);
            }

            // Example: FQL [A, B] and screening [X, A, Y, B, Z] give [X, A, Y, B, Z]; X goes in
            // before A, A merges, Y goes in before B, B merges, and [Z] remains.
            for (int index = 0; index < fql.Count; index++)
            {
                // index++ keeps index on the same FQL source after each insert, so the inserted
                // source is not visited again.
                while (screening.Count > 0 && !fqlLookup.ContainsKey(screening[0].Name))
                {
                    // This Source is screening-only, put it in the fql SourceList
                    fql.Insert(index++, screening[0]);
                    screening.RemoveAt(0);
                }

                if (index < fql.Count)
                {
                    if (screeningLookup.ContainsKey(fql[index].Name))
                    {
                        if (fqlLookup.ContainsKey(fql[index].Name))
                        {
                            // This Source is FQL also
                            fql[index].IsScreening = true;
                            MergeScreeningSourcesIntoFqlSources(fql[index].SubSources, screeningLookup[fql[index].Name].SubSources);
                            screening.Remove(screeningLookup[fql[index].Name]);
                        }
                    }
                }
            }

            // In case they only have screening sources left
            for (int i = 0; i < screening.Count; i++)
            {
                // Appends remaining screening-only sources, such as Z above, after the last FQL
                // source.
                if (!fqlLookup.ContainsKey(screening[i].Name))
                {
                    fql.Add(screening[i]);
                }
            }
        }
    }
}
