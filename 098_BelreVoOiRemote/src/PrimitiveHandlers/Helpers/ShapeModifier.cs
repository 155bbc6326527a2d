/*
 * Applies a ModifyShape request to a PowerPoint shape and collects failures per property instead
 * of stopping at the first one. ApplyModifications passes position and size, then fill, line, glow
 * and shadow, as separate steps to ExecutionHelper.ExecuteAndResumeNext. Each property write goes
 * through TryModifyProperty, which turns exceptions into PrimitivesResultError entries. Position
 * and size are first checked against the shape's Locked state, and a locked shape gets a
 * LockedShape error for each requested property instead of a write. Each error carries a trimmed
 * ModifyShape from BuildErrorContext that holds only the shape reference and the one failed value.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    /// <summary>
    /// Applies property modifications to a shape, including position, size, and format customisations.
    /// </summary>
    internal class ShapeModifier : IShapeModifier
    {
        /// <summary>
        /// Message used for every LockedShape error raised by the position and size steps.
        /// </summary>
        private const string ShapeIsLockedMessage = "Shape is locked.";

        /// <summary>
        /// Applies modifications to the specified shape and returns any errors that occurred.
        /// Position properties are applied first (with a pre-check for locked shapes),
        /// and shape formats afterwards.
        /// </summary>
        public IList<PrimitivesResultError<ModifyShape>> ApplyModifications(Shape shape, ModifyShape modification)
        {
            // One list shared by every helper below, holding one entry for each failed or refused
            // property; it is returned as it is.
            var errors = new List<PrimitivesResultError<ModifyShape>>();

            // The format sections run only when present in the request; a null Fill, Line, Glow or
            // Shadow leaves that part of the shape untouched.
            ExecutionHelper.ExecuteAndResumeNext(
                () => ApplyPositionAndSize(shape, modification, errors),
                () => { if (modification.Fill != null) ApplyFill(shape, modification, errors); },
                () => { if (modification.Line != null) ApplyLine(shape, modification, errors); },
                () => { if (modification.Glow != null) ApplyGlow(shape, modification, errors); },
                () => { if (modification.Shadow != null) ApplyShadow(shape, modification, errors); });
            return errors;
        }

        /// <summary>
        /// Runs the lock check and the four position writes as separate steps, all sharing the
        /// caller's error list.
        /// </summary>
        private static void ApplyPositionAndSize(Shape shape, ModifyShape modification, List<PrimitivesResultError<ModifyShape>> errors)
        {
            // Stays false if the lock check throws before assigning, so the later steps then treat
            // the shape as unlocked.
            var isLocked = false;

            ExecutionHelper.ExecuteAndResumeNext(
                () =>
                {
                    // Must run before the four property steps, because each lambda reads isLocked
                    // when it runs, not when it is created.
                    isLocked = IsShapeLocked(shape);
                },

                () => TryApplyPositionProperty(shape, modification, modification.Top,
                    "top", isLocked, (s, v) => s.Top = v, errors),
                () => TryApplyPositionProperty(shape, modification, modification.Left,
                    "left", isLocked, (s, v) => s.Left = v, errors),
                () => TryApplyPositionProperty(shape, modification, modification.Width,
                    "width", isLocked, (s, v) => s.Width = v, errors),
                () => TryApplyPositionProperty(shape, modification, modification.Height,
                    "height", isLocked, (s, v) => s.Height = v, errors)
            );
        }

        /// <summary>
        /// Handles one of top, left, width or height. An absent value is skipped, a locked shape
        /// yields a LockedShape error, and otherwise the setter runs through TryModifyProperty. For
        /// example, Top = 10 on a locked shape adds one error whose context holds only ShapeRef and
        /// Top = 10.
        /// </summary>
        private static void TryApplyPositionProperty(Shape shape, ModifyShape modification,
            float? value, string propertyName, bool isLocked,
            System.Action<Shape, float> setter, List<PrimitivesResultError<ModifyShape>> errors)
        {
            // The outer catch discards anything thrown outside TryModifyProperty, such as a
            // failure while adding the LockedShape error.
            try
            {
                // A null value means the property was not requested, so no error is reported even
                // on a locked shape.
                if (!value.HasValue) return;

                if (isLocked)
                {
                    // The error code is LockedShape and no setter is called, so the shape keeps
                    // its current value.
                    errors.Add(new PrimitivesResultError<ModifyShape>(
                        "LockedShape", ShapeIsLockedMessage, BuildErrorContext(modification, propertyName)));
                    return;
                }

                TryModifyProperty(() => setter(shape, value.Value), shape, propertyName, modification, errors);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Reads Locked through SafeReflectionAccessor. The shape counts as locked only when the
        /// read succeeds and returns msoTrue; any other state or a failed read counts as unlocked.
        /// </summary>
        private static bool IsShapeLocked(Shape shape)
        {
            return SafeReflectionAccessor.TryGetPropertyValue<Shape, MsoTriState>(
                       shape, "Locked", out var lockedState) &&
                   lockedState == MsoTriState.msoTrue;
        }


        /// <summary>
        /// Each fill field is applied only when set, in the order solid, foreground, background,
        /// transparency, and each failure is recorded separately.
        /// </summary>
        private static void ApplyFill(Shape shape, ModifyShape modification, List<PrimitivesResultError<ModifyShape>> errors)
        {
            var fill = modification.Fill;

            // SetSolidColor is a nullable flag, and only true calls Fill.Solid(); false and null
            // do nothing. It runs before the colours are set.
            if (fill.SetSolidColor == true)
                TryModifyProperty(() => shape.Fill.Solid(), shape, "fill.setSolidColor", modification, errors);

            // Colours arrive as hex strings for ColorConverter.HexToOleColor, and both null and
            // empty skip the write. If the conversion throws a non-COM exception,
            // TryModifyProperty records it as InvalidArgument.
            if (!string.IsNullOrEmpty(fill.ForegroundColor))
                TryModifyProperty(() => shape.Fill.ForeColor.RGB = ColorConverter.HexToOleColor(fill.ForegroundColor),
                    shape, "fill.foregroundColor", modification, errors);

            if (!string.IsNullOrEmpty(fill.BackgroundColor))
                TryModifyProperty(() => shape.Fill.BackColor.RGB = ColorConverter.HexToOleColor(fill.BackgroundColor),
                    shape, "fill.backgroundColor", modification, errors);

            // Transparency is cast to float, the type the interop property takes.
            if (fill.Transparency.HasValue)
                TryModifyProperty(() => shape.Fill.Transparency = (float)fill.Transparency.Value,
                    shape, "fill.transparency", modification, errors);
        }


        /// <summary>
        /// Line fields follow the same skip-if-absent pattern, and each one that fails adds its own
        /// error under its own property name.
        /// </summary>
        private static void ApplyLine(Shape shape, ModifyShape modification, List<PrimitivesResultError<ModifyShape>> errors)
        {
            var line = modification.Line;

            if (!string.IsNullOrEmpty(line.ForegroundColor))
                TryModifyProperty(() => shape.Line.ForeColor.RGB = ColorConverter.HexToOleColor(line.ForegroundColor),
                    shape, "line.foregroundColor", modification, errors);

            if (!string.IsNullOrEmpty(line.BackgroundColor))
                TryModifyProperty(() => shape.Line.BackColor.RGB = ColorConverter.HexToOleColor(line.BackgroundColor),
                    shape, "line.backgroundColor", modification, errors);

            if (line.Transparency.HasValue)
                TryModifyProperty(() => shape.Line.Transparency = (float)line.Transparency.Value,
                    shape, "line.transparency", modification, errors);

            // Maps the boolean to the Office tri-state: true becomes msoTrue and false becomes
            // msoFalse.
            if (line.Visible.HasValue)
                TryModifyProperty(() => shape.Line.Visible = line.Visible.Value ? MsoTriState.msoTrue : MsoTriState.msoFalse,
                    shape, "line.visible", modification, errors);

            if (line.Weight.HasValue)
                TryModifyProperty(() => shape.Line.Weight = line.Weight.Value,
                    shape, "line.weight", modification, errors);
        }


        private static void ApplyGlow(Shape shape, ModifyShape modification, List<PrimitivesResultError<ModifyShape>> errors)
        {
            var glow = modification.Glow;

            if (!string.IsNullOrEmpty(glow.Color))
                TryModifyProperty(() => shape.Glow.Color.RGB = ColorConverter.HexToOleColor(glow.Color),
                    shape, "glow.color", modification, errors);

            if (glow.Radius.HasValue)
                TryModifyProperty(() => shape.Glow.Radius = (float)glow.Radius.Value,
                    shape, "glow.radius", modification, errors);

            if (glow.Transparency.HasValue)
                TryModifyProperty(() => shape.Glow.Transparency = (float)glow.Transparency.Value,
                    shape, "glow.transparency", modification, errors);
        }

        private static void ApplyShadow(Shape shape, ModifyShape modification, List<PrimitivesResultError<ModifyShape>> errors)
        {
            var shadow = modification.Shadow;
            // Turned on whenever a Shadow section is present, even if all its fields are null.
            // This line is outside TryModifyProperty, so a failure here adds no error entry and
            // leaves ApplyShadow before any shadow property is set.
            shape.Shadow.Visible = MsoTriState.msoTrue;

            if (!string.IsNullOrEmpty(shadow.Color))
                TryModifyProperty(() => shape.Shadow.ForeColor.RGB = ColorConverter.HexToOleColor(shadow.Color),
                    shape, "shadow.color", modification, errors);

            if (shadow.Blur.HasValue)
                TryModifyProperty(() => shape.Shadow.Blur = (float)shadow.Blur.Value,
                    shape, "shadow.blur", modification, errors);

            if (shadow.OffsetX.HasValue)
                TryModifyProperty(() => shape.Shadow.OffsetX = (float)shadow.OffsetX.Value,
                    shape, "shadow.offsetX", modification, errors);

            if (shadow.OffsetY.HasValue)
                TryModifyProperty(() => shape.Shadow.OffsetY = (float)shadow.OffsetY.Value,
                    shape, "shadow.offsetY", modification, errors);

            if (shadow.Transparency.HasValue)
                TryModifyProperty(() => shape.Shadow.Transparency = (float)shadow.Transparency.Value,
                    shape, "shadow.transparency", modification, errors);
        }


        /// <summary>
        /// Wraps a single property setter, catching exceptions so that a failure on one property
        /// does not prevent subsequent properties from being applied.
        /// </summary>
        private static void TryModifyProperty(System.Action action, Shape shape, string propertyName,
            ModifyShape modification, List<PrimitivesResultError<ModifyShape>> errors)
        {
            try
            {
                action();
            }
            catch (COMException comException)
            {
                // The nested try keeps a failure while building the error, such as one inside
                // BuildErrorContext, from escaping; that error is then dropped.
                try
                {
                    // COM failures are coded by shape type through GetShapeTypeErrorCode:
                    // InvalidShapeType for tables, InternalError otherwise.
                    errors.Add(new PrimitivesResultError<ModifyShape>(
                        comException, GetShapeTypeErrorCode(shape),
                        BuildErrorContext(modification, propertyName)));
                }
                catch
                {
                }
            }
            catch (System.Exception ex)
            {
                try
                {
                    errors.Add(new PrimitivesResultError<ModifyShape>(
                        ex, "InvalidArgument", BuildErrorContext(modification, propertyName)));
                }
                catch
                {
                }
            }
        }

        private static string GetShapeTypeErrorCode(Shape shape)
        {
            try
            {
                // Tables get their own code; if reading HasTable itself throws, the code falls
                // back to InternalError.
                if (shape.HasTable == MsoTriState.msoTrue)
                    return "InvalidShapeType";
            }
            catch
            {
            }
            return "InternalError";
        }


        /// <summary>
        /// Builds a minimal ModifyShape containing only the failed property's value,
        /// enabling automated retry without information overload.
        /// </summary>
        private static ModifyShape BuildErrorContext(ModifyShape original, string propertyName)
        {
            // ShapeRef is kept so the error can be tied back to its shape.
            var errorContext = new ModifyShape { ShapeRef = original.ShapeRef };

            // Keys must match exactly the propertyName strings passed by the Apply methods; an
            // unknown name returns a context with only ShapeRef. For example, a failed
            // "line.weight" of 2.5 yields Line = { Weight = 2.5 } and nothing else.
            switch (propertyName)
            {
                case "top": errorContext.Top = original.Top; break;
                case "left": errorContext.Left = original.Left; break;
                case "width": errorContext.Width = original.Width; break;
                case "height": errorContext.Height = original.Height; break;

                case "fill.foregroundColor":
                    // The ?. turns a missing section into a null value rather than an exception.
                    errorContext.Fill = new ShapeFillFormat { ForegroundColor = original.Fill?.ForegroundColor };
                    break;
                case "fill.backgroundColor":
                    errorContext.Fill = new ShapeFillFormat { BackgroundColor = original.Fill?.BackgroundColor };
                    break;
                case "fill.setSolidColor":
                    errorContext.Fill = new ShapeFillFormat { SetSolidColor = original.Fill?.SetSolidColor };
                    break;
                case "fill.transparency":
                    errorContext.Fill = new ShapeFillFormat { Transparency = original.Fill?.Transparency };
                    break;

                case "line.foregroundColor":
                    errorContext.Line = new ShapeLineFormat { ForegroundColor = original.Line?.ForegroundColor };
                    break;
                case "line.backgroundColor":
                    errorContext.Line = new ShapeLineFormat { BackgroundColor = original.Line?.BackgroundColor };
                    break;
                case "line.transparency":
                    errorContext.Line = new ShapeLineFormat { Transparency = original.Line?.Transparency };
                    break;
                case "line.visible":
                    errorContext.Line = new ShapeLineFormat { Visible = original.Line?.Visible };
                    break;
                case "line.weight":
                    errorContext.Line = new ShapeLineFormat { Weight = original.Line?.Weight };
                    break;

                case "glow.color":
                    errorContext.Glow = new ShapeGlowFormat { Color = original.Glow?.Color };
                    break;
                case "glow.radius":
                    errorContext.Glow = new ShapeGlowFormat { Radius = original.Glow?.Radius };
                    break;
                case "glow.transparency":
                    errorContext.Glow = new ShapeGlowFormat { Transparency = original.Glow?.Transparency };
                    break;

                case "shadow.color":
                    errorContext.Shadow = new ShapeShadowFormat { Color = original.Shadow?.Color };
                    break;
                case "shadow.blur":
                    errorContext.Shadow = new ShapeShadowFormat { Blur = original.Shadow?.Blur };
                    break;
                case "shadow.offsetX":
                    errorContext.Shadow = new ShapeShadowFormat { OffsetX = original.Shadow?.OffsetX };
                    break;
                case "shadow.offsetY":
                    errorContext.Shadow = new ShapeShadowFormat { OffsetY = original.Shadow?.OffsetY };
                    break;
                case "shadow.transparency":
                    errorContext.Shadow = new ShapeShadowFormat { Transparency = original.Shadow?.Transparency };
                    break;
            }

            return errorContext;
        }
    }
}
