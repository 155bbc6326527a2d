/*
 * Reads a set of benchmark menus from JSON and then appends built-in entries to some of them. The
 * menus sit in a dictionary under the "result" key, and BenchmarkMenuNames gives the key used for
 * each menu kind. CreateBenchmarkMenus gives the comparison and relative menus one shared
 * identifier-lookup item and one shared predefined-benchmark item. The fixed-income menu gets its
 * own lookup item. ResolvedBenchmark carries a benchmark's identifiers together with the
 * identifiers it resolved to.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Benchmarks {
    [JsonObject(MemberSerialization.OptIn)]
    public class BenchmarkMenus {
        public enum BenchmarkMenuType {
            Comparison,
            Relative,
            FixedIncome,
        }

        /// <summary>
        /// Maps each menu kind to its key in the "result" dictionary; CreateBenchmarkMenus finds
        /// menus only through this table.
        /// </summary>
        public static readonly Dictionary<BenchmarkMenuType, string> BenchmarkMenuNames = new Dictionary<BenchmarkMenuType, string>() {
            { BenchmarkMenuType.Comparison, "comp-default" },
            { BenchmarkMenuType.Relative, "rel-default" },
            { BenchmarkMenuType.FixedIncome, "fixed-income" },
        };

        private Dictionary<string, BenchmarkMenu> _menus;

        public static BenchmarkMenus CreateBenchmarkMenus(string json) {
            var res = JsonConvert.DeserializeObject<BenchmarkMenus>(json);
            // The extra items are added only when both the comparison and relative menus exist, so
            // if either key is absent neither menu changes. New items go after the children read
            // from JSON.
            if(res.Menus.TryGetValue(BenchmarkMenuNames[BenchmarkMenuType.Comparison], out var comp) &&
                res.Menus.TryGetValue(BenchmarkMenuNames[BenchmarkMenuType.Relative], out var rel)) {
                var idLookup = new BenchmarkMenuItem {
                    DisplayName = "Identifier Lookup...",
                    Dialog = IDWidgetDialogType.IdentifierLookup,
                };
                // The same item instance goes into both menus, so a change to it shows in both.
                comp.Children.Add(idLookup);
                rel.Children.Add(idLookup);

                var predefined = new BenchmarkMenuItem {
                    DisplayName = "Predefined Benchmark...",
                    Id = "Predefined",
                    WidgetBenchmark = "33324",
                };
                comp.Children.Add(predefined);
                rel.Children.Add(predefined);
            }

            // The fixed-income menu is checked on its own and gets a separate lookup instance,
            // with no predefined item.
            if(res.Menus.TryGetValue(BenchmarkMenuNames[BenchmarkMenuType.FixedIncome], out var fi)) {
                var idLookup = new BenchmarkMenuItem {
                    DisplayName = "Identifier Lookup...",
                    Dialog = IDWidgetDialogType.IdentifierLookup,
                };
                fi.Children.Add(idLookup);
            }

            return res;
        }

        /// <summary>
        /// Json.NET fills this through the private setter because of the JsonProperty attribute; it
        /// is the only serialized member of the class.
        /// </summary>
        [JsonProperty("result")]
        public Dictionary<string, BenchmarkMenu> Menus {
            get => _menus;
            private set => _menus = value;
        }
    }

    [JsonObject(MemberSerialization.OptIn)]
    public class BenchmarkMenu {
        [JsonProperty("Version")]
        public int Version { get; private set; }

        [JsonProperty("Children")]
        public List<BenchmarkMenuItem> Children { get; set; }
    }

    /// <summary>
    /// This class is not opt-in like the two above, so Json.NET also maps public properties without
    /// JsonProperty, such as Dialog, by their own names.
    /// </summary>
    public class BenchmarkMenuItem {
        private List<BenchmarkMenuItem> _children;

        [JsonProperty("DisplayName")]
        public string DisplayName { get; set; }

        [JsonProperty("Id")]
        public string Id { get; set; }

        [JsonProperty("wb")]
        public string WidgetBenchmark { get; set; }

        /// <summary>
        /// False for the lookup items built in CreateBenchmarkMenus, which set no Id.
        /// </summary>
        public bool HasId => !string.IsNullOrEmpty(this.Id);

        public IDWidgetDialogType? Dialog { get; set; }

        [JsonProperty("Children")]
        public List<BenchmarkMenuItem> Children {
            get => _children;
            set => _children = value;
        }
    }

    public class ResolvedBenchmark {
        // Both of these are serialized
        [JsonProperty("benchmark")]
        public string DynamicID { get; set; }
        [JsonProperty("ticker")]
        public string RelativeID { get; set; }

        [JsonProperty("resolved")]
        public List<string> ResolvedIDs { get; set; }
    }
}
