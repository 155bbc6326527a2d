using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General.Drawings
{
    /// <summary>
    /// Methods used to map enumeration values to display names, cursors, etc.
    /// </summary>
    public static class DrawingToolsExtensionMethods
    {
        /// <summary>
        /// Returns a bool flag denoting whether the tool is a trendline-based drawing tool, used by <see cref="PaneContextDrawingControlPlugin"/>.
        /// </summary>
        public static bool IsTrendlineBasedTool(this DrawingTools t)
        {
            // Each Is*Tool check compares only the first AlvatecChartEventAttribute on the enum value,
            // so a tool maps to exactly one event type.
            return t.GetAlvatecChartEventType() == AlvatecChartEventType.Trend;
        }

        /// <summary>
        /// Returns a bool flag denoting whether the tool is a pick-based drawing tool, used by <see cref="PaneContextDrawingControlPlugin"/>.
        /// </summary>
        public static bool IsPickBasedTool(this DrawingTools t)
        {
            return t.GetAlvatecChartEventType() == AlvatecChartEventType.Pick;
        }

        /// <summary>
        /// Returns a bool flag denoting whether the tool is a point-based drawing tool, used by <see cref="PaneContextDrawingControlPlugin"/>.
        /// </summary>
        public static bool IsPickPointBasedTool(this DrawingTools t)
        {
            return t.GetAlvatecChartEventType() == AlvatecChartEventType.PickPoint;
        }

        /// <summary>
        /// Returns a bool flag denoting whether the tool is any FdsChart tool, used by <see cref="PaneContextDrawingControlPlugin"/>.
        /// </summary>
        public static bool IsFdsChartTool(this DrawingTools t)
        {
            // A tool without an AlvatecChartEventAttribute reports None, so this is false for it.
            return t.GetAlvatecChartEventType() != AlvatecChartEventType.None;
        }

        /// <summary>
        /// Gets the <see cref="AlvatecChartEventType"/> mapped to this <see cref="DrawingTools"/>.
        /// </summary>
        public static AlvatecChartEventType GetAlvatecChartEventType(this DrawingTools t)
        {
            // Only attributes[0] is read; a second AlvatecChartEventAttribute on the same value would
            // be ignored.
            var attributes = t.GetAttributes(typeof(AlvatecChartEventAttribute));
            if (attributes != null && attributes.Count > 0)
            {
                return ((AlvatecChartEventAttribute) attributes[0]).EventType;
            }

            // None is the fallback both for a null attribute list and for an empty one.
            return AlvatecChartEventType.None;
        }

        /// <summary>
        /// True when the value carries at least one PersistentAcrossChartsAttribute; the
        /// attribute's contents are never read.
        /// </summary>
        public static bool IsPersistentAcrossCharts(this DrawingTools t)
        {
            var attributes = t.GetAttributes(typeof(PersistentAcrossChartsAttribute));

            return attributes != null && attributes.Count > 0;
        }

        /// <summary>
        /// True when the value carries at least one SerializableFieldAttribute; only its presence
        /// counts.
        /// </summary>
        public static bool IsSerializableTool(this DrawingTools t)
        {
            var attributes = t.GetAttributes(typeof(SerializableFieldAttribute));

            return attributes != null && attributes.Count > 0;
        }


        /// <summary>
        /// Gets the name of the cursor mapped to this Core.DrawingTools
        /// </summary>
        public static string GetCursor(this DrawingTools t)
        {
            var attributes = t.GetAttributes(typeof(CursorNameAttribute));
            if (attributes != null && attributes.Count > 0)
            {
                // The "as" cast means an attribute of another type at index 0 yields the empty
                // string instead of throwing.
                var cursorNameAttribute = attributes[0] as CursorNameAttribute;
                if (cursorNameAttribute != null)
                    return cursorNameAttribute.CursorName;
            }

            // An empty string means no cursor is mapped, so callers cannot tell a missing
            // attribute from an empty cursor name.
            return string.Empty;
        }

        /// <summary>
        /// Used by <see cref="DrawingTools.RctTool"/>.
        /// </summary>
        public static bool GetDrawAsRect(this DrawingTools t)
        {
            var attributes = t.GetAttributes(typeof(DrawAsRectAttribute));
            if (attributes != null && attributes.Count > 0)
            {
                // A missing attribute, or one of another type at index 0, leaves the tool drawn as
                // not a rectangle.
                var drawAsRectAttribute = attributes[0] as DrawAsRectAttribute;
                if (drawAsRectAttribute != null)
                    return drawAsRectAttribute.DrawAsRect;
            }

            return false;
        }

        /// <summary>
        /// Return the set of flags of data types the drawing tool is associatable with, or
        /// <see cref="DataAssociationTypes.None"/> if no types are included.
        /// </summary>
        public static DataAssociationTypes GetDataAssociationTypes(this DrawingTools t)
        {

            var attributes = t.GetAttributes(typeof(DataAssociationTypesAttribute));


            // Flags come only from the first attribute; None means the tool cannot be associated
            // with any data type.
            if (attributes != null && attributes.Count() > 0)
            {
                var dataAssocTypesAttribute = attributes[0] as DataAssociationTypesAttribute;

                if (dataAssocTypesAttribute != null)
                    return dataAssocTypesAttribute.DataAssociationTypes;
            }

            return DataAssociationTypes.None;
        }
    }
}
