/*
 * Walks benchmark menu trees and builds a map from integer widget benchmark ids to menu item ids,
 * which GetBenchmark then reads. The public walk handles each named menu once and recurses through
 * its items depth-first, children before the item itself. Only the two JSON-marked fields are
 * serialized, so the seen menu names and the mappings are kept together.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Benchmarks
{
    [JsonObject(MemberSerialization.OptIn)]
    internal class BenchmarkUpgradeCache
    {
        [JsonProperty("CacheMenuNames")]
        private readonly HashSet<string> _cachedMenuNames = new HashSet<string>();
        /// <summary>
        /// The HashSet is not thread-safe on its own, so every access goes through this lock, while
        /// the dictionary handles its own concurrency.
        /// </summary>
        private readonly object _cachedMenuNamesLock = new object();

        [JsonProperty("Benchmarks")]
        private readonly ConcurrentDictionary<int, string> _benchmarks =
            new ConcurrentDictionary<int, string>();

        public void CacheLegacyIdWidgetDynamicBenchmarkIds(BenchmarkMenus menus)
        {
            if (menus == null)
            {
                throw new ArgumentNullException(nameof(menus));
            }

            foreach (var entry in menus.Menus)
            {
                lock (_cachedMenuNamesLock)
                {
                    // Add returns false for a name already seen, so a menu is walked at most once
                    // over the cache's lifetime, even across calls.
                    if (!_cachedMenuNames.Add(entry.Key))
                    {
                        continue;
                    }
                }

                // Null items are skipped inside the private overload.
                foreach (var menuItem in entry.Value.Children)
                {
                    CacheLegacyIdWidgetDynamicBenchmarkIds(menuItem);
                }
            }
        }

        private void CacheLegacyIdWidgetDynamicBenchmarkIds(BenchmarkMenuItem menuItem)
        {
            if (menuItem == null)
            {
                return;
            }

            if (menuItem.Children != null)
            {
                foreach (var child in menuItem.Children)
                {
                    CacheLegacyIdWidgetDynamicBenchmarkIds(child);
                }
            }

            if (string.IsNullOrEmpty(menuItem.WidgetBenchmark))
            {
                return;
            }

            var widgetId = NaConvert.Convert<int>(menuItem.WidgetBenchmark);
            // GetOrAdd keeps the first id stored for a widget id. For example, items "A" and "B"
            // that both name widget 42 throw "[42->B]", while the same item seen twice passes.
            if (_benchmarks.GetOrAdd(widgetId, menuItem.Id) != menuItem.Id)
            {
                throw new InvalidDataException(
                    $"Cannot have duplicate legacy ID widget dynamic benchmark ID mappings. [{widgetId}->{menuItem.Id}]");
            }
        }

        internal string GetBenchmark(int widgetId)
        {
            // An unknown widget id yields an empty string rather than null.
            return _benchmarks.TryGetValue(widgetId, out var result) ? result : string.Empty;
        }
    }
}
