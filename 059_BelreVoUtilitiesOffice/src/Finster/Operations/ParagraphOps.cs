/*
 * Writes text and paragraph formatting into a text shape. On create, it reuses a shape already
 * registered under shapeId or adds a horizontal textbox with mandatory geometry and registers it.
 * Modify and duplicate fetch the existing shape, and delete removes it and returns. Otherwise the
 * optional text is written, and each paragraph operation is applied either to all paragraphs or to
 * listed zero-based indices. Apply sets bullets, alignment, indent, spacing and font on each
 * paragraph range, then applies per-run fonts inside it.
 */
using BelreVo.Utilities.Office.Finster.Exceptions;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Linq;
using TriState = Microsoft.Office.Core.MsoTriState;

namespace BelreVo.Utilities.Office.Finster.Operations
{
    class ParagraphOps : IFinsterShapeOperation
    {
        public string OperationName { get { return this.GetType().Name; } }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId,
                                       IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            var shapeOperation = container as ShapeModification;
            if (shapeOperation == null)
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);

            var slide = powerPointUtils.GetSlide(slideModification);
            Microsoft.Office.Interop.PowerPoint.Shape shape = null;

            switch (action)
            {
                case ActionType.create:
                    // If another operation has already registered a shape under this id, for
                    // example one that ran earlier in OperationsMap.PerformOperations, the
                    // paragraphs are written into it instead of adding a second textbox.
                    if (powerPointUtils.ShapeExists(slideModification, shapeId))
                        shape = powerPointUtils.GetShape(slideModification, shapeId);
                    else
                    {
                        shape = slide.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal,
                                                        JsonUtilities.Mandatory<float>(shapeOperation.Left, "left"),
                                                        JsonUtilities.Mandatory<float>(shapeOperation.Top, "top"),
                                                        JsonUtilities.Mandatory<float>(shapeOperation.Width, "width"),
                                                        JsonUtilities.Mandatory<float>(shapeOperation.Height, "height"));
                        powerPointUtils.AddShape(shapeId, shape);
                    }
                    break;

                case ActionType.modify:
                case ActionType.duplicate: // just foolproofing
                    shape = powerPointUtils.GetShape(slideModification, shapeId);
                    break;

                case ActionType.delete:
                    shape = powerPointUtils.GetShape(slideModification, shapeId);
                    shape.Delete();
                    return OperationStatus.Success;
            }

            // The text is replaced before the paragraph operations run, so their indices refer to
            // the paragraphs of the new text.
            if (shapeOperation.Text != null)
                shape.TextFrame.TextRange.Text = shapeOperation.Text;

            // Only TextConsumed is set here. FontFormatConsumed is left as it was.
            context.TextConsumed = true;

            // Operations apply in list order. When two of them set the same property on the same
            // paragraph, the later one wins.
            foreach (var op in shapeOperation.ParagraphOps)
            {
                var targetType = op.Target.Type;
                
                if(targetType == ParagraphOpTargetType.all)
                {
                    // Paragraphs(-1, -1) returns the whole text as a paragraph range, and its
                    // Count gives the number of paragraphs. PowerPoint paragraph indices start at
                    // 1, hence the loop bounds.
                    var count = shape.TextFrame.TextRange.Paragraphs(-1, -1).Count;
                    for (var i = 1; i <= count; i++)
                    {
                        var par = shape.TextFrame.TextRange.Paragraphs(i);
                        Apply(par, op);
                    }
                }
                else
                {
                    // Any target other than "all" must list explicit indices. Without them, a
                    // MissingJsonFieldException names the "indices" field.
                    if (op.Target.Indices == null)
                        throw new MissingJsonFieldException("indices");

                    foreach (var index in op.Target.Indices)
                    {
                        // JSON indices are zero-based and PowerPoint's are one-based. For example,
                        // index 0 maps to Paragraphs(1), the first paragraph.
                        var range = shape.TextFrame.TextRange.Paragraphs(index + 1);
                        Apply(range, op);
                    }
                }
            }

            return OperationStatus.Success;
        }

        private void Apply(TextRange text, ParagraphOp op)
        {
            // An operation without a Set block changes nothing.
            if (op.Set == null)
                return;

            if (op.Set.Bullet != null)
            {
                // When the visibility flag is off, the bullet is hidden and every other bullet
                // field in the operation is ignored.
                if (!op.Set.Bullet.Visible.Flag())
                    text.ParagraphFormat.Bullet.Visible = TriState.msoFalse;
                else
                {
                    var prevVal = text.ParagraphFormat.Bullet.Visible;
                    text.ParagraphFormat.Bullet.Visible = TriState.msoTrue;

                    // Setting the None type turns the bullet off again, even though Visible was
                    // just set to true.
                    if (op.Set.Bullet.Type != null)
                    {
                        switch (op.Set.Bullet.Type)
                        {
                            case BulletType.TypeEnum.None:
                                text.ParagraphFormat.Bullet.Type = PpBulletType.ppBulletNone;
                                break;
                            case BulletType.TypeEnum.Numbered:
                                text.ParagraphFormat.Bullet.Type = PpBulletType.ppBulletNumbered;
                                break;
                            case BulletType.TypeEnum.Unnumbered:
                                text.ParagraphFormat.Bullet.Type = PpBulletType.ppBulletUnnumbered;
                                break;
                        }
                    }

                    if (op.Set.Bullet.Style.HasValue)
                        text.ParagraphFormat.Bullet.Style = op.Set.Bullet.Style.Value;

                    // The colour string is converted by PowerPointUtilities.ParseColor and applied
                    // to the bullet's font, not to the paragraph text.
                    if (!string.IsNullOrEmpty(op.Set.Bullet.Color))
                        text.ParagraphFormat.Bullet.Font.Color.RGB = PowerPointUtilities.ParseColor(op.Set.Bullet.Color);

                    if (op.Set.Bullet.Size.HasValue)
                        text.ParagraphFormat.Bullet.RelativeSize = op.Set.Bullet.Size.Value;

                    if (op.Set.Bullet.Character.HasValue)
                        text.ParagraphFormat.Bullet.Character = op.Set.Bullet.Character.Value;
                }
            }

            if (op.Set.HorizontalAlignment != null)
            {
                switch (op.Set.HorizontalAlignment)
                {
                    case ParagraphHorizontalAlignment.Left: text.ParagraphFormat.Alignment = PpParagraphAlignment.ppAlignLeft; break;
                    case ParagraphHorizontalAlignment.Center: text.ParagraphFormat.Alignment = PpParagraphAlignment.ppAlignCenter; break;
                    case ParagraphHorizontalAlignment.Right: text.ParagraphFormat.Alignment = PpParagraphAlignment.ppAlignRight; break;
                    case ParagraphHorizontalAlignment.Distributed: text.ParagraphFormat.Alignment = PpParagraphAlignment.ppAlignDistribute; break;
                    case ParagraphHorizontalAlignment.ThaiDistributed: text.ParagraphFormat.Alignment = PpParagraphAlignment.ppAlignThaiDistribute; break;
                }
            }

            // The indent level is set on the text range itself, unlike the other settings, which
            // go through ParagraphFormat.
            if (op.Set.IndentLevel.HasValue)
                text.IndentLevel = op.Set.IndentLevel.Value;

            if (op.Set.SpaceBefore.HasValue)
                text.ParagraphFormat.SpaceBefore = op.Set.SpaceBefore.Value;

            if (op.Set.SpaceAfter.HasValue)
                text.ParagraphFormat.SpaceAfter = op.Set.SpaceAfter.Value;

            // LineSpacing maps to SpaceWithin, PowerPoint's spacing between lines inside a
            // paragraph.
            if (op.Set.LineSpacing.HasValue)
                text.ParagraphFormat.SpaceWithin = op.Set.LineSpacing.Value;

            if (op.Set.Font != null)
                ApplyFontToRange(text, op.Set.Font);

            // Runs are applied after the paragraph-level font, so they override it within their
            // span. Start is zero-based within this paragraph. For example, Start 3 and Length 5
            // select characters 4 through 8.
            if (op.Set.Runs != null)
            {
                foreach (var run in op.Set.Runs)
                {
                    var range = text.Characters(run.Start + 1, run.Length);
                    ApplyFontToRange(range, run.Font);
                }
            }
        }

        /// <summary>
        /// A null font is ignored. Otherwise, only the fields present in the JSON are written, and
        /// everything else keeps its current formatting.
        /// </summary>
        private void ApplyFontToRange(TextRange range, ParagraphFontType font)
        {
            if (font == null)
                return;

            if (font.Size.HasValue)
                range.Font.Size = font.Size.Value;

            if (!string.IsNullOrEmpty(font.Family))
                range.Font.Name = font.Family;

            if (!string.IsNullOrEmpty(font.Color))
                range.Font.Color.RGB = PowerPointUtilities.ParseColor(font.Color);

            if (font.Bold.HasValue)
                range.Font.Bold = font.Bold.TriState();

            if (font.Italic.HasValue)
                range.Font.Italic = font.Italic.TriState();

            if (font.Underline.HasValue)
                range.Font.Underline = font.Underline.TriState();

            // ChangeCase rewrites the characters themselves to uppercase rather than setting a
            // caps attribute. AllCaps false therefore does nothing and does not restore the
            // original case.
            if (font.AllCaps.HasValue && font.AllCaps.Value)
                range.ChangeCase(PpChangeCase.ppCaseUpper);
        }
    }
}
