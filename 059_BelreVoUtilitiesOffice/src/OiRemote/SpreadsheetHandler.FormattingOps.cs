/*
 * Applies a batch of range formatting requests through Excel interop and reports problems per
 * request rather than stopping at the first one. ApplyFormatting resolves each request's range,
 * then sets properties in a fixed order: borders, style, fill, interior, font, alignment, sizing,
 * number formats, visibility and locking. Most writes go through XlEnumResolver along with a
 * per-request list of error strings, which ends up as at most one FormattingApplicationError for
 * that request. Interior settings go to ApplyInteriorFormatting, which orders pattern, solid
 * colours and pattern colours, then hands off to one gradient helper. Edit mode and
 * ExcelNoActiveWorkbookException stop the whole batch.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Cell, fill, font, and alignment formatting operations, kept in a separate
    /// partial so the core SpreadsheetHandler.Excel.cs file stays manageable.
    /// </summary>
    [SuppressMessage(
        "Maintainability",
        "CA1502:Avoid excessive complexity",
        Justification = "Borders, interior (solid/pattern/gradient), font, and alignment " +
                        "can all apply to the same range, so the orchestration is intrinsically long.")]
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
        /// <inheritdoc />
        public List<FormattingApplicationError> ApplyFormatting(
            RangeFormatApplication[] formatApplications)
        {
            // Each request adds at most one entry, and the entry's ApplicationIndex matches the
            // request's position in formatApplications. A request with no problems adds nothing,
            // so an empty list means no request reported one.
            List<FormattingApplicationError> errors = new List<FormattingApplicationError>();
            ExcelApplication excelApp = new ExcelApplication(this._excelInteropApp);

            // This check runs once, before the loop and outside any try, so edit mode reaches the
            // caller before any range is touched.
            if (excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode to apply formatting.");
            }

            for (int index = 0; index < formatApplications.Length; index++)
            {
                RangeFormatApplication application = formatApplications[index];

                try
                {
                    // A null request and a request without a Range are both reported here with a
                    // null address, and the loop moves on to the next index.
                    if (application?.Range == null)
                    {
                        errors.Add(new FormattingApplicationError
                        {
                            ApplicationIndex = index,
                            ErrorMessage = "Range is required",
                            RangeAddress = null
                        });
                        continue;
                    }

                    // A missing Formatting is reported with the requested address so the caller
                    // can identify the range.
                    if (application.Formatting == null)
                    {
                        errors.Add(new FormattingApplicationError
                        {
                            ApplicationIndex = index,
                            ErrorMessage = "Formatting is required",
                            RangeAddress = application.Range.Address
                        });
                        continue;
                    }

                    // If resolving the range fails, the exception falls to the outer catch, which
                    // records it for this request and skips all of its properties.
                    Range range = GetRangeFromReferenceAddress(application.Range);
                    // Shared by every property step of this request, including
                    // ApplyBorderFormatting and ApplyInteriorFormatting, so all of their messages
                    // end up in one combined error.
                    List<string> propertyErrors = new List<string>();

                    if (application.Formatting.Borders != null)
                    {
                        ApplyBorderFormatting(range, application.Formatting.Borders, propertyErrors);
                    }

                    // Style is applied after borders and before fill, font and alignment. The
                    // explicit settings that follow therefore override those parts of the named
                    // style, while the style itself may replace borders set just above.
                    if (!string.IsNullOrEmpty(application.Formatting.StyleName))
                    {
                        try
                        {
                            range.Style = application.Formatting.StyleName;
                        }
                        catch (Exception ex)
                        {
                            // Style and Fill Color use their own try/catch instead of
                            // XlEnumResolver, recording the message with a "Style:" or "Fill
                            // Color:" prefix.
                            propertyErrors.Add($"Style: {ex.Message}");
                        }
                    }

                    // FillColor is written before the Interior settings, so when Interior also
                    // sets Color, that later write replaces this one.
                    if (application.Formatting.FillColor.HasValue)
                    {
                        try
                        {
                            range.Interior.Color = application.Formatting.FillColor.Value;
                        }
                        catch (Exception ex)
                        {
                            propertyErrors.Add($"Fill Color: {ex.Message}");
                        }
                    }

                    if (application.Formatting.Interior != null)
                    {
                        ApplyInteriorFormatting(range, application.Formatting.Interior, propertyErrors);
                    }

                    RangeFontFormatting font = application.Formatting.Font;
                    if (font != null)
                    {
                        // Each nullable font property is written only when it has a value, so an
                        // omitted property leaves the cells' current setting as it is. The write
                        // is handed to TryApply together with a label and propertyErrors, rather
                        // than assigned directly.
                        if (font.Bold.HasValue)
                        {
                            XlEnumResolver.TryApply(
                                $"Font.Bold",
                                () => range.Font.Bold = font.Bold.Value,
                                propertyErrors);
                        }

                        if (font.Italic.HasValue)
                        {
                            XlEnumResolver.TryApply(
                                $"Font.Italic",
                                () => range.Font.Italic = font.Italic.Value,
                                propertyErrors);
                        }

                        if (font.Strikethrough.HasValue)
                        {
                            XlEnumResolver.TryApply(
                                $"Font.Strikethrough",
                                () => range.Font.Strikethrough = font.Strikethrough.Value,
                                propertyErrors);
                        }

                        if (font.Subscript.HasValue)
                        {
                            XlEnumResolver.TryApply(
                                $"Font.Subscript",
                                () => range.Font.Subscript = font.Subscript.Value,
                                propertyErrors);
                        }

                        if (font.Superscript.HasValue)
                        {
                            XlEnumResolver.TryApply(
                                $"Font.Superscript",
                                () => range.Font.Superscript = font.Superscript.Value,
                                propertyErrors);
                        }

                        if (font.Size.HasValue)
                        {
                            XlEnumResolver.TryApply(
                                $"Font.Size",
                                () => range.Font.Size = font.Size.Value,
                                propertyErrors);
                        }

                        if (font.Color.HasValue)
                        {
                            XlEnumResolver.TryApply(
                                $"Font.Color",
                                () => range.Font.Color = font.Color.Value,
                                propertyErrors);
                        }

                        // ColorIndex, Underline, ThemeColor and ThemeFont are passed to
                        // TryResolveAndApply without a HasValue check. The resolver receives the
                        // raw requested value and a setter to call with the resolved value.
                        XlEnumResolver.TryResolveAndApply<XlColorIndex>(
                            font.ColorIndex,
                            v => range.Font.ColorIndex = v,
                            propertyErrors);

                        if (!string.IsNullOrEmpty(font.Name))
                        {
                            XlEnumResolver.TryApply(
                                $"Font.Name",
                                () => range.Font.Name = font.Name,
                                propertyErrors);
                        }

                        XlEnumResolver.TryResolveAndApply<XlUnderlineStyle>(
                            font.Underline,
                            v => range.Font.Underline = v,
                            propertyErrors);

                        XlEnumResolver.TryResolveAndApply<XlThemeColor>(
                            font.ThemeColor,
                            v => range.Font.ThemeColor = v,
                            propertyErrors);

                        // Unlike the other enum setters here, this one casts the resolved value
                        // back to XlThemeFont before assigning it.
                        XlEnumResolver.TryResolveAndApply<XlThemeFont>(
                            font.ThemeFont,
                            v => range.Font.ThemeFont = (XlThemeFont)v,
                            propertyErrors);

                        if (font.TintAndShade.HasValue)
                        {
                            XlEnumResolver.TryApply(
                                $"Font.TintAndShade",
                                () => range.Font.TintAndShade = font.TintAndShade.Value,
                                propertyErrors);
                        }
                    }

                    // Alignment, sizing, number format, visibility and locking come from the
                    // formatting object itself, so they are applied even when Font is null.
                    RangeFormatting formatting = application.Formatting;

                    XlEnumResolver.TryResolveAndApply<XlHAlign>(
                        formatting.HorizontalAlignment,
                        v => range.HorizontalAlignment = v,
                        propertyErrors);

                    XlEnumResolver.TryResolveAndApply<XlVAlign>(
                        formatting.VerticalAlignment,
                        v => range.VerticalAlignment = v,
                        propertyErrors);

                    XlEnumResolver.TryResolveAndApply<XlOrientation>(
                        formatting.Orientation,
                        v => range.Orientation = v,
                        propertyErrors);

                    if (formatting.IndentLevel.HasValue)
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.IndentLevel),
                            () => range.IndentLevel = formatting.IndentLevel.Value,
                            propertyErrors);
                    }

                    if (formatting.WrapText.HasValue)
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.WrapText),
                            () => range.WrapText = formatting.WrapText.Value,
                            propertyErrors);
                    }

                    if (formatting.ShrinkToFit.HasValue)
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.ShrinkToFit),
                            () => range.ShrinkToFit = formatting.ShrinkToFit.Value,
                            propertyErrors);
                    }

                    // Geometry and display properties that apply uniformly (RowHeight/
                    // ColumnWidth sized to the whole range selection).
                    if (formatting.RowHeight.HasValue)
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.RowHeight),
                            () => range.RowHeight = formatting.RowHeight.Value,
                            propertyErrors);
                    }

                    if (formatting.ColumnWidth.HasValue)
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.ColumnWidth),
                            () => range.ColumnWidth = formatting.ColumnWidth.Value,
                            propertyErrors);
                    }

                    // NumberFormat and NumberFormatLocal both set the cells' number format, one in
                    // the invariant form and one in the user's locale. When both are supplied, the
                    // local string, written second, is the one that stays.
                    if (!string.IsNullOrEmpty(formatting.NumberFormat))
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.NumberFormat),
                            () => range.NumberFormat = formatting.NumberFormat,
                            propertyErrors);
                    }

                    if (!string.IsNullOrEmpty(formatting.NumberFormatLocal))
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.NumberFormatLocal),
                            () => range.NumberFormatLocal = formatting.NumberFormatLocal,
                            propertyErrors);
                    }

                    // Hide-rows/hide-columns are applied to the entire row/column of the
                    // selection, since Hidden toggles the whole row or column.
                    if (formatting.RowHidden.HasValue)
                    {
                        // For example, hiding A2:B2 hides all of row 2, including cells outside
                        // the requested range.
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.RowHidden),
                            () => range.EntireRow.Hidden = formatting.RowHidden.Value,
                            propertyErrors);
                    }

                    if (formatting.ColumnHidden.HasValue)
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.ColumnHidden),
                            () => range.EntireColumn.Hidden = formatting.ColumnHidden.Value,
                            propertyErrors);
                    }

                    // Locking is meaningful primarily when the containing worksheet is
                    // protected; it does not stop edits on its own.
                    if (formatting.Locked.HasValue)
                    {
                        XlEnumResolver.TryApply(
                            nameof(RangeFormatting.Locked),
                            () => range.Locked = formatting.Locked.Value,
                            propertyErrors);
                    }

                    // All property failures for this request are joined into one message, for
                    // example "Style: ...; Fill Color: ...", and carry the requested address.
                    if (propertyErrors.Count > 0)
                    {
                        errors.Add(new FormattingApplicationError
                        {
                            ApplicationIndex = index,
                            ErrorMessage = string.Join("; ", propertyErrors),
                            RangeAddress = application.Range.Address
                        });
                    }
                }
                catch (ExcelEditModeException)
                {
                    // Hard stop rather than reporting per-cell - the caller should know on the first occurrence and cancel the whole operation.
                    throw;
                }
                catch (ExcelNoActiveWorkbookException)
                {
                    // Likewise, a missing active workbook stops the whole operation.
                    throw;
                }
                catch (Exception ex)
                {
                    // Any other exception ends only this request, and the loop goes on with the
                    // next index. The address is read null-safely so this catch can't throw again.
                    errors.Add(new FormattingApplicationError
                    {
                        ApplicationIndex = index,
                        ErrorMessage = ex.Message,
                        RangeAddress = application?.Range?.Address
                    });
                }
            }

            return errors;
        }

        /// <summary>
        /// Interior writes happen in a fixed order: pattern, then solid fill colours, then
        /// pattern-overlay colours, then at most one gradient. errors is the caller's
        /// propertyErrors list, so interior problems are merged into that request's single error
        /// message.
        /// </summary>
        private static void ApplyInteriorFormatting(
            Range range,
            RangeInteriorFormatting interior,
            List<string> errors)
        {
            // When a Pattern is requested, set it first. Setting Interior.Pattern
            // resets pattern-related and gradient-related properties, so any color
            // applied alongside it must come after to actually take effect.
            if (XlEnumResolver.TryResolve<XlPattern>(interior.Pattern, out int patternStyle, errors))
            {
                // This step runs only when a requested pattern resolves. With no pattern or an
                // unresolved one, the method goes straight on to the colours.
                XlEnumResolver.TryApply(
                    nameof(XlPattern),
                    () => range.Interior.Pattern = patternStyle,
                    errors);

                // A pattern of xlPatternNone means no fill, so the method stops here and ignores
                // every colour and gradient in the same request. For example, Pattern none
                // together with Color red leaves the range unfilled.
                if (patternStyle == (int)XlPattern.xlPatternNone)
                {
                    return;
                }
            }

            // Color, ColorIndex and ThemeColor all describe the solid fill and are written in that
            // order, so when several are supplied the later writes land on top of the earlier
            // ones.
            if (interior.Color.HasValue)
            {
                XlEnumResolver.TryApply(
                    $"Interior.Color",
                    () => range.Interior.Color = interior.Color.Value,
                    errors);
            }

            XlEnumResolver.TryResolveAndApply<XlColorIndex>(
                interior.ColorIndex,
                v => range.Interior.ColorIndex = v,
                errors);

            XlEnumResolver.TryResolveAndApply<XlThemeColor>(
                interior.ThemeColor,
                v => range.Interior.ThemeColor = v,
                errors);

            // TintAndShade, which Excel takes from -1 (darker) to 1 (lighter), is written after
            // the colours so it adjusts the colour that remains.
            if (interior.TintAndShade.HasValue)
            {
                XlEnumResolver.TryApply(
                    $"Interior.TintAndShade",
                    () => range.Interior.TintAndShade = interior.TintAndShade.Value,
                    errors);
            }

            // Pattern-overlay colors apply to pattern fills, including gradients.
            if (interior.PatternColor.HasValue)
            {
                // The pattern colour, colour index, theme colour and tint follow the same order as
                // the solid fill but target the pattern's foreground.
                XlEnumResolver.TryApply(
                    $"Interior.PatternColor",
                    () => range.Interior.PatternColor = interior.PatternColor.Value,
                    errors);
            }

            XlEnumResolver.TryResolveAndApply<XlColorIndex>(
                interior.PatternColorIndex,
                v => range.Interior.PatternColorIndex = v,
                errors);

            XlEnumResolver.TryResolveAndApply<XlThemeColor>(
                interior.PatternThemeColor,
                v => range.Interior.PatternThemeColor = v,
                errors);

            if (interior.PatternTintAndShade.HasValue)
            {
                XlEnumResolver.TryApply(
                    $"Interior.PatternTintAndShade",
                    () => range.Interior.PatternTintAndShade = interior.PatternTintAndShade.Value,
                    errors);
            }

            // Gradients only render when Interior.Pattern is a gradient pattern, so each
            // helper sets the pattern before the gradient's properties. A linear gradient
            // takes precedence over a rectangular one.
            if (interior.LinearGradient != null)
            {
                ApplyLinearGradientFormatting(range, interior.LinearGradient, errors);
            }
            else if (interior.RectangularGradient != null)
            {
                ApplyRectangularGradientFormatting(range, interior.RectangularGradient, errors);
            }
        }

        /// <summary>
        /// All the gradient writes run inside a single lambda passed to TryApply under the
        /// "Interior.LinearGradient" label. If one assignment throws, the remaining ones are
        /// skipped, while the pattern and any earlier settings stay applied.
        /// </summary>
        private static void ApplyLinearGradientFormatting(
            Range range,
            InteriorLinearGradientFormatting linearGradientFormatting,
            List<string> errors)
        {
            // ReSharper disable once SuggestVarOrType_Elsewhere
            XlEnumResolver.TryApply(
                $"Interior.LinearGradient",
                () =>
                {
                    range.Interior.Pattern = (int)XlPattern.xlPatternLinearGradient;

                    // Re-fetches the Gradient on every call because Pattern being set above
                    // can replace the underlying gradient object. The gradient's mutable
                    // properties (Degree, ColorStops) persist on whichever instance is current.
                    LinearGradient linearGradient = (LinearGradient)range.Interior.Gradient;

                    // The angle is changed only when Degree is supplied; otherwise the gradient
                    // object's current Degree is left as it is.
                    if (linearGradientFormatting.Degree.HasValue)
                    {
                        linearGradient.Degree = linearGradientFormatting.Degree.Value;
                    }

                    // Replaces rather than merges: when ColorStops is provided, the
                    // gradient uses only those stops.
                    if (linearGradientFormatting.ColorStops != null)
                    {
                        // A null ColorStops list keeps the existing stops, while an empty list
                        // clears them all and adds none.
                        linearGradient.ColorStops.Clear();
                        foreach (InteriorGradientColorStop stop in linearGradientFormatting.ColorStops)
                        {
                            // A stop without a Position is added at 0.0, the start of the
                            // gradient, so two stops without positions both sit at the start.
                            ColorStop added = linearGradient.ColorStops.Add(stop.Position ?? 0.0);

                            // Color, TintAndShade and ThemeColor are set on the new stop only when
                            // supplied, in that order, so a supplied ThemeColor is the last colour
                            // write on the stop.
                            if (stop.Color.HasValue)
                            {
                                added.Color = stop.Color.Value;
                            }

                            if (stop.TintAndShade.HasValue)
                            {
                                added.TintAndShade = stop.TintAndShade.Value;
                            }

                            if (stop.ThemeColor.HasValue)
                            {
                                added.ThemeColor = stop.ThemeColor.Value;
                            }
                        }
                    }
                },
                errors);
        }

        /// <summary>
        /// Follows the same flow as the linear helper, but selects the rectangular gradient pattern
        /// and sets the rectangle's edges instead of an angle. All the writes share one lambda
        /// labelled "Interior.RectangularGradient".
        /// </summary>
        private static void ApplyRectangularGradientFormatting(
            Range range,
            InteriorRectangularGradientFormatting rectangularGradientFormatting,
            List<string> errors)
        {
            // ReSharper disable once SuggestVarOrType_Elsewhere
            XlEnumResolver.TryApply(
                $"Interior.RectangularGradient",
                () =>
                {
                    range.Interior.Pattern = (int)XlPattern.xlPatternRectangularGradient;

                    // Re-fetches the Gradient on every call because Pattern being set above
                    // can replace the underlying gradient object. The gradient's mutable
                    // properties (Rect*, ColorStops) persist on whichever instance is current.
                    RectangularGradient rectangularGradient = (RectangularGradient)range.Interior.Gradient;

                    // Each edge is written independently, so an unspecified edge keeps whatever
                    // value the current gradient object holds.
                    if (rectangularGradientFormatting.RectangleLeft.HasValue)
                    {
                        rectangularGradient.RectangleLeft = rectangularGradientFormatting.RectangleLeft.Value;
                    }

                    if (rectangularGradientFormatting.RectangleRight.HasValue)
                    {
                        rectangularGradient.RectangleRight = rectangularGradientFormatting.RectangleRight.Value;
                    }

                    if (rectangularGradientFormatting.RectangleTop.HasValue)
                    {
                        rectangularGradient.RectangleTop = rectangularGradientFormatting.RectangleTop.Value;
                    }

                    if (rectangularGradientFormatting.RectangleBottom.HasValue)
                    {
                        rectangularGradient.RectangleBottom = rectangularGradientFormatting.RectangleBottom.Value;
                    }

                    if (rectangularGradientFormatting.ColorStops != null)
                    {
                        // As with the linear gradient, a non-null list replaces every existing
                        // stop, and an empty list leaves the gradient with none.
                        rectangularGradient.ColorStops.Clear();
                        foreach (InteriorGradientColorStop stop in rectangularGradientFormatting.ColorStops)
                        {
                            // A missing Position defaults to 0.0 here as well.
                            ColorStop added = rectangularGradient.ColorStops.Add(stop.Position ?? 0.0);

                            if (stop.Color.HasValue)
                            {
                                added.Color = stop.Color.Value;
                            }

                            if (stop.TintAndShade.HasValue)
                            {
                                added.TintAndShade = stop.TintAndShade.Value;
                            }

                            if (stop.ThemeColor.HasValue)
                            {
                                added.ThemeColor = stop.ThemeColor.Value;
                            }
                        }
                    }
                },
                errors);
        }
    }
}
