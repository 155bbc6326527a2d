/*
 * Applies the general shape properties of a ShapeModification, creating or deleting the shape when
 * asked. On create it adds a horizontal textbox at the required position and size unless a shape
 * with the modification's Id already exists, and registers it under shapeId; otherwise it fetches
 * the existing shape. Delete removes the shape from the slide and from the powerPointUtils
 * registry. Every other property is written only when present, and text-related ones only when the
 * shape has a text frame. Text and font formatting are skipped when an earlier stage, such as
 * Table or TextReplacements, has set the matching ParseContext flag.
 */
using Microsoft.Office.Interop.PowerPoint;

using System;
using System.Collections.Generic;

using Microsoft.Office.Core;

using BelreVo.Utilities.Office.Finster.Converters;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Operations
{
    class TopLevelCatchAll : IFinsterShapeOperation
    {
        public string OperationName { get { return "TopLevelCatchAll";  } }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId, IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            ShapeModification shapeMod = container as ShapeModification;
            if (shapeMod == null)
            {
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);
            }

            var slide = powerPointUtils.GetSlide(slideModification);
            Shape shape = null;

            // A create whose Id already names a shape on the slide falls through to the lookup, so
            // it then behaves like a modify.
            if (action == ActionType.create && !powerPointUtils.ShapeExists(slideModification, shapeMod.Id))
            {
                shape = slide.Shapes.AddTextbox(
                    MsoTextOrientation.msoTextOrientationHorizontal, 
                    JsonUtilities.Mandatory(shapeMod.Left, "left"),
                    JsonUtilities.Mandatory(shapeMod.Top, "top"), 
                    JsonUtilities.Mandatory(shapeMod.Width, "width"),
                    JsonUtilities.Mandatory(shapeMod.Height, "height"));
                powerPointUtils.AddShape(shapeId, shape);
            }
            else
            {
                shape = powerPointUtils.GetShape(slideModification, shapeId);
            }

            if (action == ActionType.delete)
            {
                shape.Delete();
                // After removal from the slide the Id is also dropped from the powerPointUtils
                // shape registry.
                powerPointUtils.DeleteShape(shapeMod.Id);
                return OperationStatus.Success;
            }

            if (shapeMod.AutoSize != null && shape.HasTextFrame())
            {
                // True lets the shape resize to fit its text; false turns autosizing off.
                shape.TextFrame.AutoSize = shapeMod.AutoSize == true ? PpAutoSize.ppAutoSizeShapeToFitText : PpAutoSize.ppAutoSizeNone;
            }

            if (shapeMod.Left != null)
            {
                shape.Left = (float)shapeMod.Left;
            }

            if (shapeMod.Top != null)
            {
                shape.Top = (float)shapeMod.Top;
            }

            if (shapeMod.Height != null)
            {
                shape.Height = (float)shapeMod.Height;
            }

            if (shapeMod.Width != null)
            {
                shape.Width = (float)shapeMod.Width;
            }

            // Set the text if the Text Replacements stage has not already done so
            if (!context.TextConsumed && shapeMod.Text != null && shape.HasTextFrame())
            {
                // Set the text of the textbox
                shape.TextFrame.TextRange.Text = shapeMod.Text;
            }

            // Set the font formatting if the Text Replacements stage has not already done so
            if (!context.FontFormatConsumed && shape.HasTextFrame())
            {
                // Font formatting comes from the ShapeModification's own fields and applies to the
                // whole text range.
                PowerPointUtilities.ApplyTextFormatting(shape.TextFrame.TextRange, shapeMod);
            }

            // Set the tags if any have been specified
            if (shapeMod.Tags != null)
            {
                foreach (KeyValuePair<string, string> keyValue in shapeMod.Tags)
                {
                    // Each key and value pair in Tags is added to the shape through Tags.Add.
                    shape.Tags.Add(keyValue.Key, keyValue.Value);
                }
            }
            if (shapeMod.WordWrap != null && shape.HasTextFrame())
            {
                // The nullable WordWrap value is converted to an Office tri-state before it is
                // assigned.
                shape.TextFrame.WordWrap = shapeMod.WordWrap.TriState();
            }

            if (shapeMod.FillColor != null)
            {
                // Fill is made visible before its colour is set, so the colour shows even on a
                // shape that had no fill.
                shape.Fill.Visible = MsoTriState.msoTrue;
                shape.Fill.ForeColor.RGB = PowerPointUtilities.ParseColor(shapeMod.FillColor);
            }

            if (shapeMod.LineColor != null)
            {
                // Line colour and line width are set independently, each only when given.
                shape.Line.ForeColor.RGB = PowerPointUtilities.ParseColor(shapeMod.LineColor);
            }

            if (shapeMod.LineWidth != null)
            {
                shape.Line.Weight = (float)shapeMod.LineWidth;
            }

            if (shapeMod.TextVerticalAlignment != null && shape.HasTextFrame())
            {
                // The JSON vertical alignment is mapped to a PowerPoint text anchor by the
                // converter class.
                shape.TextFrame.VerticalAnchor = ConvertVerticalAnchor.Convert(shapeMod.TextVerticalAlignment.Value);
            }

            return OperationStatus.Success;
        }
    }
}
