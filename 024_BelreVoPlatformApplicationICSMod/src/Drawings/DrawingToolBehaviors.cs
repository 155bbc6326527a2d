/*
 * Builds a table in the static constructor that maps every DrawingTools enum value to a
 * DrawingToolBehavior, filled from that value's extension lookups. The GetBehavior extension
 * method serves entries from this table. It returns the same shared instance for a tool on every
 * call, so changes made to that object are seen by later callers.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Model.Drawings {
    public static class DrawingToolBehaviors {
        static DrawingToolBehaviors() {
            _drawingBehaviorsByType = new Dictionary<DrawingTools, DrawingToolBehavior>();

            // Enum.GetValues lists every defined value; two names sharing one numeric value would
            // make Add throw during type initialisation.
            foreach (DrawingTools t in Enum.GetValues(typeof(DrawingTools))) {
                var drawingBehavior = new DrawingToolBehavior();
                drawingBehavior.PropertyName = t.GetPropertyName();
                drawingBehavior.ChartEventType = t.GetAlvatecChartEventType();
                drawingBehavior.IsSupported = t.IsFeatureAvailable();
                var dataAssociations = t.GetDataAssociationTypes();
                // A null association result becomes None; otherwise the returned value is cast to
                // the enum.
                drawingBehavior.DataAssociations = null == dataAssociations ? DataAssociationTypes.None : (DataAssociationTypes)dataAssociations;
                drawingBehavior.CursorName = t.GetCursor();
                drawingBehavior.IsPersistentAcrossCharts = t.IsPersistentAcrossCharts();
                drawingBehavior.DrawAsRect = t.GetDrawAsRect();


                _drawingBehaviorsByType.Add(t, drawingBehavior);
            }
        }

        /// <summary>
        /// The indexer throws KeyNotFoundException for a value not defined in the enum, such as one
        /// produced by casting an arbitrary integer.
        /// </summary>
        public static DrawingToolBehavior GetBehavior(this DrawingTools tool) {
            return _drawingBehaviorsByType[tool];
        }

        private static Dictionary<DrawingTools, DrawingToolBehavior> _drawingBehaviorsByType;
    }
}
