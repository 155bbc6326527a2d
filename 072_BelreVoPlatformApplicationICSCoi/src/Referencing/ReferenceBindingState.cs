/*
 * Holds one binding collection for chart-scope parameters and one per plot index, and is the
 * object serialized as the binder's saved state.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    [JsonObject(MemberSerialization.OptIn)]
    internal class ReferenceBindingState
    {
        [JsonProperty("ChartBindings")]
        private readonly ReferenceBindingCollection _chartBindings;

        [JsonProperty("PlotBindings")]
        private readonly IDictionary<int, ReferenceBindingCollection> _plotBindings;
        
        public ReferenceBindingCollection ChartBindings { get { return _chartBindings; } }

        public ReferenceBindingCollection GetPlotBindings(int plotIndex)
        {
            ReferenceBindingCollection collection;
            // Looking up an unseen index creates and stores an empty collection, so reads can add
            // entries that later appear in the saved output.
            if (!_plotBindings.TryGetValue(plotIndex, out collection))
            {
                _plotBindings[plotIndex] = collection = new ReferenceBindingCollection();
            }
            return collection;
        }

        public ReferenceBindingState()
        {
            _chartBindings = new ReferenceBindingCollection();
            _plotBindings = new Dictionary<int, ReferenceBindingCollection>();
        }

        [JsonConstructor]
        private ReferenceBindingState([JsonProperty("ChartBindings")] ReferenceBindingCollection chartBindings,
                                      [JsonProperty("PlotBindings")] IDictionary<int, ReferenceBindingCollection> plotBindings)
        {
            // Missing or null JSON properties fall back to empty containers, so neither field is
            // ever null.
            _chartBindings = chartBindings ?? new ReferenceBindingCollection();
            _plotBindings = plotBindings ?? new Dictionary<int, ReferenceBindingCollection>();
        }
    }
}
