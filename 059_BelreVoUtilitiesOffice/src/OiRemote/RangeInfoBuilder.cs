/*
 * Reads formatting and validation settings from Excel interop objects (font, interior, border,
 * validation) into plain info objects, one property at a time. Each property goes through a TryGet
 * helper, so a failing read leaves only that field null instead of aborting the whole snapshot.
 * The helpers call a getter lambda, map DBNull to null, and convert the value or turn it into an
 * enum name. Any exception is recorded through AddError on the RangeInfo given to the constructor.
 * Error paths are built by appending dotted suffixes, and indexes for gradient color stops, to the
 * caller's parentProperty, so each error names the property that failed.
 */
using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Office.OiRemote
{
    internal class RangeInfoBuilder
    {
        /// <summary>
        /// Shared with the caller; this builder only writes into it, appending to PrimitiveErrors
        /// as reads fail.
        /// </summary>
        private readonly RangeInfo _rangeInfo;

        public RangeInfoBuilder(RangeInfo rangeInfo)
        {
            _rangeInfo = rangeInfo;
        }

        #region Try Get Methods

        /// <summary>
        /// For reference-typed results: DBNull becomes null so callers see one form of "no value".
        /// With TResult as dynamic, the DBNull test runs against the runtime type.
        /// </summary>
        public TResult TryGetObject<TResult>(Func<TResult> getter, string property = null)
            where TResult : class
        {
            try
            {
                var result = getter();
                if (result is System.DBNull)
                {
                    return null;
                }
                return result;
            }
            catch (COMException ex)
            {
                // COM failures are logged with code "COMException" and everything else as
                // "InternalException"; property may be null when the caller passed no path.
                var context = new RangeInfoErrorContext { Property = property };
                AddError(context, "COMException", ex.Message);
                return null;
            }
            catch (Exception ex)
            {
                var context = new RangeInfoErrorContext { Property = property };
                AddError(context, "InternalException", ex.Message);
                return null;
            }
        }

        /// <summary>
        /// For getters already typed as a value type, so no DBNull check or conversion is needed;
        /// the result is only wrapped in a nullable.
        /// </summary>
        public TResult? TryGetValueAsNullableValue<TResult>(Func<TResult> getter, string property = null)
            where TResult : struct
        {
            try
            {
                return new TResult?(getter());
            }
            catch (COMException ex)
            {
                var context = new RangeInfoErrorContext { Property = property };
                AddError(context, "COMException", ex.Message);
                return null;
            }
            catch (Exception ex)
            {
                var context = new RangeInfoErrorContext { Property = property };
                AddError(context, "InternalException", ex.Message);
                return null;
            }
        }

        /// <summary>
        /// For COM properties typed as object: the boxed value goes through Convert.ChangeType, so
        /// a boxed double 255.0 read from a Color property becomes int 255. A value ChangeType
        /// can't convert throws and is logged as InternalException with a null result.
        /// </summary>
        public TResult? TryGetObjectAsNullableValue<TResult>(Func<object> getter, string property = null)
            where TResult : struct
        {
            try
            {
                var result = getter();
                if (result is System.DBNull)
                {
                    return null;
                }
                return new TResult?((TResult)Convert.ChangeType(result, typeof(TResult)));
            }
            catch (COMException ex)
            {
                var context = new RangeInfoErrorContext { Property = property };
                AddError(context, "COMException", ex.Message);
                return null;
            }
            catch (Exception ex)
            {
                var context = new RangeInfoErrorContext { Property = property };
                AddError(context, "InternalException", ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns a display name instead of a number: the enum member name when the value is
        /// defined, xlNone's name for -4142, otherwise the raw integer as text, so an undefined 5
        /// yields "5".
        /// </summary>
        public string TryGetObjectAsEnumName<TResult>(Func<object> getter, string property = null)
            where TResult : System.Enum
        {
            try
            {
                var result = getter();
                if (result is System.DBNull)
                {
                    return null;
                }

                // ChangeType accepts a boxed double as well as an int, so 3.0 becomes 3 before the
                // enum cast.
                var resultInt = (int)Convert.ChangeType(result, typeof(int));
                // The cast goes through object because a generic Enum parameter can't be cast from
                // int directly. Unboxing succeeds only for enums whose underlying type is int; any
                // other type throws and is logged as InternalException.
                var enumResult = (TResult)(object)resultInt;
                if (Enum.IsDefined(typeof(TResult), enumResult))
                {
                    return enumResult.ToString();
                }

                // Checked for every TResult, not only XlLineStyle, but only after IsDefined has
                // failed.
                if (resultInt == -4142) // -4142 == XlLineStyle.xlLineStyleNone
                {
                    return Microsoft.Office.Interop.Excel.Constants.xlNone.ToString();
                }

                return resultInt.ToString();
            }
            catch (COMException ex)
            {
                var context = new RangeInfoErrorContext { Property = property };
                AddError(context, "COMException", ex.Message);
                return null;
            }
            catch (Exception ex)
            {
                var context = new RangeInfoErrorContext { Property = property };
                AddError(context, "InternalException", ex.Message);
                return null;
            }
        }

        #endregion Try Get Methods

        /// <summary>
        /// Each font property is read independently, so one failing property leaves the others
        /// filled. FontStyle and Name use TryGetObject&lt;dynamic&gt;, so they keep whatever
        /// runtime type COM returns.
        /// </summary>
        public FontInfo GetFontInfo(Font font, string parentProperty)
        {
            var info = new FontInfo
            {
                Bold = TryGetObjectAsNullableValue<bool>(() => font.Bold, parentProperty + ".bold"),
                Color = TryGetObjectAsNullableValue<int>(() => font.Color, parentProperty + ".color"),
                ColorIndex = TryGetObjectAsEnumName<XlColorIndex>(() => font.ColorIndex, parentProperty + ".colorIndex"),
                FontStyle = TryGetObject<dynamic>(() => font.FontStyle, parentProperty + ".fontStyle"),
                Italic = TryGetObjectAsNullableValue<bool>(() => font.Italic, parentProperty + ".italic"),
                Name = TryGetObject<dynamic>(() => font.Name, parentProperty + ".name"),
                Size = TryGetObjectAsNullableValue<double>(() => font.Size, parentProperty + ".size"),
                Strikethrough = TryGetObjectAsNullableValue<bool>(() => font.Strikethrough, parentProperty + ".strikethrough"),
                Subscript = TryGetObjectAsNullableValue<bool>(() => font.Subscript, parentProperty + ".subscript"),
                Superscript = TryGetObjectAsNullableValue<bool>(() => font.Superscript, parentProperty + ".superscript"),
                ThemeColor = TryGetObjectAsEnumName<XlThemeColor>(() => font.ThemeColor, parentProperty + ".themeColor"),
                ThemeFont = TryGetObjectAsEnumName<XlThemeFont>(() => font.ThemeFont, parentProperty + ".themeFont"),
                TintAndShade = TryGetObjectAsNullableValue<double>(() => font.TintAndShade, parentProperty + ".tintAndShade"),
                Underline = TryGetObjectAsEnumName<XlUnderlineStyle>(() => font.Underline, parentProperty + ".underline")
            };

            return info;
        }

        /// <summary>
        /// The fixed interior properties are read first. A gradient block is added only when the
        /// Gradient object is one of the two known interop types.
        /// </summary>
        public InteriorInfo GetInteriorInfo(Interior interior, string parentProperty)
        {
            var info = new InteriorInfo
            {
                Color = TryGetObjectAsNullableValue<int>(() => interior.Color, parentProperty + ".color"),
                ColorIndex = TryGetObjectAsEnumName<XlColorIndex>(() => interior.ColorIndex, parentProperty + ".colorIndex"),
                Pattern = TryGetObjectAsEnumName<XlPattern>(() => interior.Pattern, parentProperty + ".pattern"),
                PatternColor = TryGetObjectAsNullableValue<int>(() => interior.PatternColor, parentProperty + ".patternColor"),
                PatternColorIndex = TryGetObjectAsEnumName<XlColorIndex>(() => interior.PatternColorIndex, parentProperty + ".patternColorIndex"),
                TintAndShade = TryGetObjectAsNullableValue<double>(() => interior.TintAndShade, parentProperty + ".tintAndShade"),
                ThemeColor = TryGetObjectAsEnumName<XlThemeColor>(() => interior.ThemeColor, parentProperty + ".themeColor"),
                PatternTintAndShade = TryGetObjectAsNullableValue<double>(() => interior.PatternTintAndShade, parentProperty + ".patternTintAndShade"),
                PatternThemeColor = TryGetObjectAsEnumName<XlThemeColor>(() => interior.PatternThemeColor, parentProperty + ".patternThemeColor")
            };

            // Read as object and pattern-matched: when it is null, DBNull or a failed read,
            // neither LinearGradient nor RectangularGradient is set.
            var gradient = TryGetObject<object>(() => interior.Gradient, parentProperty + ".gradient");
            if (gradient is LinearGradient linearGradient)
            {
                var property = parentProperty + ".linearGradient";
                // The ColorStops collection is read directly here rather than through a TryGet
                // helper. Only the per-stop properties inside GetColorStops are guarded.
                info.LinearGradient = new LinearGradientInfo
                {
                    Degree = TryGetValueAsNullableValue<double>(() => linearGradient.Degree, property + ".degree"),
                    ColorStops = GetColorStops(linearGradient.ColorStops, property + ".colorStops"),
                };
            }
            else if (gradient is RectangularGradient rectangularGradient)
            {
                var property = parentProperty + ".rectangularGradient";
                // The generic argument of TryGetValueAsNullableValue is inferred as the getter's
                // return type, so no explicit type is needed here.
                info.RectangularGradient = new RectangularGradientInfo
                {
                    RectangleLeft = TryGetValueAsNullableValue(() => rectangularGradient.RectangleLeft, property + ".rectangleLeft"),
                    RectangleRight = TryGetValueAsNullableValue(() => rectangularGradient.RectangleRight, property + ".rectangleRight"),
                    RectangleTop = TryGetValueAsNullableValue(() => rectangularGradient.RectangleTop, property + ".rectangleTop"),
                    RectangleBottom = TryGetValueAsNullableValue(() => rectangularGradient.RectangleBottom, property + ".rectangleBottom"),
                    ColorStops = GetColorStops(rectangularGradient.ColorStops, property + ".colorStops"),
                };
            }

            return info;
        }

        /// <summary>
        /// Returns null rather than an info object when Validation.Type can't be read. Nothing is
        /// recorded in PrimitiveErrors for that case.
        /// </summary>
        public ValidationInfo GetValidationInfo(Validation validation, string parentProperty)
        {
            int validationType;
            try
            {
                validationType = validation.Type;
            }
            catch
            {
                // Error retrieving Validation.Type, indicates that there is no validation on this cell, return null
                return null;
            }

            // Type reuses the already-read integer so the property isn't read a second time. It
            // still goes through TryGetObjectAsEnumName to get a member name.
            var info = new ValidationInfo
            {
                AlertStyle = TryGetObjectAsEnumName<XlDVAlertStyle>(() => validation.AlertStyle, parentProperty + ".alertStyle"),
                ErrorMessage = TryGetObject<string>(() => validation.ErrorMessage, parentProperty + ".errorMessage"),
                ErrorTitle = TryGetObject<string>(() => validation.ErrorTitle, parentProperty + ".errorTitle"),
                Formula1 = TryGetObject<string>(() => validation.Formula1, parentProperty + ".formula1"),
                Formula2 = TryGetObject<string>(() => validation.Formula2, parentProperty + ".formula2"),
                IgnoreBlank = TryGetValueAsNullableValue<bool>(() => validation.IgnoreBlank, parentProperty + ".ignoreBlank"),
                InCellDropdown = TryGetValueAsNullableValue<bool>(() => validation.InCellDropdown, parentProperty + ".inCellDropdown"),
                InputMessage = TryGetObject<string>(() => validation.InputMessage, parentProperty + ".inputMessage"),
                InputTitle = TryGetObject<string>(() => validation.InputTitle, parentProperty + ".inputTitle"),
                Operator = TryGetObjectAsEnumName<XlFormatConditionOperator>(() => validation.Operator, parentProperty + ".operator"),
                ShowError = TryGetValueAsNullableValue<bool>(() => validation.ShowError, parentProperty + ".showError"),
                ShowInput = TryGetValueAsNullableValue<bool>(() => validation.ShowInput, parentProperty + ".showInput"),
                Type = TryGetObjectAsEnumName<XlDVType>(() => validationType, parentProperty + ".type"),
                Value = TryGetValueAsNullableValue<bool>(() => validation.Value, parentProperty + ".value")
            };

            return info;
        }

        /// <summary>
        /// Same per-property pattern as the font reader: LineStyle and Weight go through the
        /// enum-name helper, which also maps -4142 to xlNone.
        /// </summary>
        public BorderInfo GetBorderInfo(Border border, string parentProperty)
        {
            return new BorderInfo
            {
                LineStyle = TryGetObjectAsEnumName<XlLineStyle>(() => border.LineStyle, parentProperty + ".lineStyle"),
                Color = TryGetObjectAsNullableValue<int>(() => border.Color, parentProperty + ".color"),
                ColorIndex = TryGetObjectAsEnumName<XlColorIndex>(() => border.ColorIndex, parentProperty + ".colorIndex"),
                Weight = TryGetObjectAsEnumName<XlBorderWeight>(() => border.Weight, parentProperty + ".weight"),
                TintAndShade = TryGetObjectAsNullableValue<double>(() => border.TintAndShade, parentProperty + ".tintAndShade")
            };
        }

        /// <summary>
        /// Walks the COM collection in order and builds paths such as
        /// "x.linearGradient.colorStops[0].position". An empty collection yields an empty list, not
        /// null.
        /// </summary>
        private List<GradientColorStop> GetColorStops(ColorStops colorStops, string parentProperty)
        {
            var result = new List<GradientColorStop>();
            int i = 0;
            foreach (ColorStop stop in colorStops)
            {
                // The lambdas capture i and stop, but each TryGet call runs its lambda at once
                // while the initializer executes, so every path uses the current index.
                result.Add(new GradientColorStop
                {
                    Position = TryGetObjectAsNullableValue<double>(() => stop.Position, $"{parentProperty}[{i}].position"),
                    Color = TryGetObjectAsNullableValue<int>(() => stop.Color, $"{parentProperty}[{i}].color"),
                    TintAndShade = TryGetObjectAsNullableValue<double>(() => stop.TintAndShade, $"{parentProperty}[{i}].tintAndShade"),
                    ThemeColor = TryGetObjectAsEnumName<XlThemeColor>(() => stop.ThemeColor, $"{parentProperty}[{i}].themeColor")
                });
                // Incremented only after all four reads, so every property of one stop shares the
                // same index.
                i++;
            }
            return result;
        }

        /// <summary>
        /// Public so other code can log against the same RangeInfo. The list is created on the
        /// first error, so PrimitiveErrors stays null when every read succeeds.
        /// </summary>
        public void AddError(RangeInfoErrorContext context, string code, string message)
        {
            if (_rangeInfo.PrimitiveErrors == null)
            {
                _rangeInfo.PrimitiveErrors = new List<RangeInfoError>();
            }

            _rangeInfo.PrimitiveErrors.Add(new RangeInfoError
            {
                Context = context,
                Code = code,
                Message = message
            });
        }
    }
}
