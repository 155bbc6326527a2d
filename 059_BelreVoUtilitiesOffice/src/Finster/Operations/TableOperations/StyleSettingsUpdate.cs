/*
 * Applies a named table style and six highlight and banding switches from the StyleSettingsUpdate
 * block of TableData to an existing table shape. The style is applied only when a non-empty name
 * is given, and always before the switches are written. Each switch falls back to false when
 * absent, so a flag left out of the JSON turns that feature off rather than leaving it unchanged.
 */
using Microsoft.Office.Interop.PowerPoint;

using System;

using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Operations.TableOperations
{
    class StyleSettingsUpdate : IFinsterShapeOperation
    {
        public string OperationName { get { return GetType().Name; } }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId, IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            TableData tableData = container as TableData;
            if (tableData == null)
            {
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);
            }
            Shape shape = powerPointUtils.GetShape(slideModification, shapeId);

            if (!string.IsNullOrEmpty(tableData.StyleSettingsUpdate.Style))
            {
                // False is passed for the SaveFormatting argument of ApplyStyle.
                shape.Table.ApplyStyle(tableData.StyleSettingsUpdate.Style, false);
            }
            // Each Optional call returns the JSON value, or false when the field is null.
            shape.Table.FirstRow = JsonUtilities.Optional(tableData.StyleSettingsUpdate.IsFirstRowHightlighted, false);
            shape.Table.FirstCol = JsonUtilities.Optional(tableData.StyleSettingsUpdate.IsFirstColumnHighlighted, false);
            shape.Table.LastRow = JsonUtilities.Optional(tableData.StyleSettingsUpdate.IsLastRowHightlighted, false);
            shape.Table.LastCol = JsonUtilities.Optional(tableData.StyleSettingsUpdate.IsLastColumnHighlighted, false);
            shape.Table.HorizBanding = JsonUtilities.Optional(tableData.StyleSettingsUpdate.AreRowsBanded, false);
            shape.Table.VertBanding = JsonUtilities.Optional(tableData.StyleSettingsUpdate.AreColumnsBanded, false);

            return OperationStatus.Success;
        }
    }
}
