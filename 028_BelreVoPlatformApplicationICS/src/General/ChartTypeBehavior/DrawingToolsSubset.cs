/*
 * A set of drawing tools allowed for a chart type, read from the JSON "DrawingTools" array through
 * the private constructor. An empty set allows every tool.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.Drawings;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class DrawingToolsSubset
    {
        public static readonly DrawingToolsSubset Empty = new DrawingToolsSubset(Enumerable.Empty<DrawingTools>());

        [JsonProperty("DrawingTools")]
        private readonly HashSet<DrawingTools> _drawingToolTypes;

        public ISet<DrawingTools> DrawingToolTypes
        {
            get 
            { 
                // When the JSON had no "DrawingTools" property the field is null, and the shared
                // Empty instance's set is returned instead.
                var result = _drawingToolTypes;
                return result ?? Empty.DrawingToolTypes;
            }
        }

        public bool IsValidDrawingTool(DrawingTools toolType)
        {
            // With an empty set any tool passes; with {A} only A passes.
            return !DrawingToolTypes.Any() || DrawingToolTypes.Contains(toolType);
        }

        [JsonConstructor]
        private DrawingToolsSubset() {}

        public DrawingToolsSubset(IEnumerable<DrawingTools> drawingTools)
        {
            Contract.Requires(null != drawingTools);
            _drawingToolTypes = new HashSet<DrawingTools>(drawingTools);
        }

        public static DrawingToolsSubset DeepClone(DrawingToolsSubset toClone)
        {
            // Copies into a new HashSet, so the clone's set does not share changes with the
            // original's; a source with a null field gives an empty clone.
            return new DrawingToolsSubset(toClone.DrawingToolTypes);
        }
    }
}
