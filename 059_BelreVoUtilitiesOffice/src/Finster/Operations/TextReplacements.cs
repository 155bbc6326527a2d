/*
 * Sets and edits the text of an existing shape for a top-level ShapeModification without creating
 * any shape. When Text is given it first replaces the whole text, and then each find and replace
 * pair runs in order on the result. An empty find string is accepted only as an insert into a
 * shape whose text is empty. It sets TextConsumed on the shared ParseContext so TopLevelCatchAll
 * does not write Text again afterwards.
 */
using Microsoft.Office.Interop.PowerPoint;

using System;

using BelreVo.Utilities.Office.Finster.Exceptions;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Operations
{
    /// <summary>
    /// Top-Level Text Replacements. This is a special case because top-level
    /// Text Replacements do not create shapes.
    /// </summary>
    class TextReplacements : IFinsterShapeOperation
    {
        public string OperationName { get { return GetType().Name; } }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId, IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            ShapeModification shapeMod = container as ShapeModification;
            if (shapeMod == null)
            {
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);
            }

            Shape shape = powerPointUtils.GetShape(slideModification, shapeId);

            if (shapeMod.Text != null)
            {
                // Set the text of the textbox
                shape.TextFrame.TextRange.Text = shapeMod.Text;
            }

            // The flag is set even when Text is null, so the catch-all stage leaves the text to
            // this stage.
            context.TextConsumed = true;

            foreach (TextReplacement replacement in shapeMod.TextReplacements)
            {
                // Both fields must be present; a null in either throws MissingJsonFieldException,
                // while an empty Replace string is allowed.
                if (replacement.Find == null)
                {
                    throw new MissingJsonFieldException("find");
                }

                if (replacement.Replace == null)
                {
                    throw new MissingJsonFieldException("replace");
                }

                if (replacement.Find.Length == 0)
                {
                    // With an empty find the replacement becomes the whole text, but only when the
                    // current text is empty; otherwise it throws.
                    if (shape.TextFrame.TextRange.Text.Length == 0)
                    {
                        // This looks like an insert into an empty textbox
                        shape.TextFrame.TextRange.Text = replacement.Replace;
                    }
                    else
                    {
                        throw new ArgumentException("Empty find string in the " + OperationName + " operation when the current text is not empty");
                    }
                }
                else
                {
                    // Replace returns the range it changed, or null when the find text does not
                    // occur.
                    var found = shape.TextFrame.TextRange.Replace(
                        FindWhat: replacement.Find,
                        ReplaceWhat: replacement.Replace);
                    while (found != null)
                    {
                        // Each search starts after the previous hit: a hit at Start 5 with Length
                        // 3 gives After 7, so the next search begins past that hit.
                        found = shape.TextFrame.TextRange.Replace(
                            FindWhat: replacement.Find,
                            ReplaceWhat: replacement.Replace,
                            After: found.Start + found.Length - 1);
                    }
                }
            }

            return OperationStatus.Success;
        }
    }
}
