using Microsoft.Office.Core;
using System;
using System.Collections.Generic;
using System.Reflection;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    /// <summary>Helpers for applying chart format DTOs onto Excel (<c>Microsoft.Office.Interop.Excel.*</c>) and PowerPoint (<c>Microsoft.Office.Interop.PowerPoint.*</c>) COM objects interchangeably.</summary>
    /// <remarks>
    ///   <para>Every assignment is wrapped in try/catch and goes through <c>dynamic</c> sites that bind against whatever members the object actually has. Applied property paths are recorded when an applied list is supplied so callers can tell which mutations actually stuck.</para>
    ///   <para>Enum assignments rebind via <c>BelreVo.Utilities.Office.Finster.Utilities.Extensions.Convert</c>. Exception details are surfaced via the <c>onError</c> callback; a <c>null</c> callback means silent failure. Primitives use <c>TrySet&lt;T&gt;</c>. Enums delegate to <c>TrySetPiaEnum</c>.</para>
    /// </remarks>
    internal static partial class ChartFormattingUtils
    {
        /// <summary>Checks whether a nullable has a value, invokes the setter, and records the path. Value types only (bool, int, double, enums).</summary>
        /// <param name="setter">Delegate that invokes the underlying dynamic assignment for the value.</param>
        /// <param name="value">Nullable DTO value. Returns <c>false</c> immediately if <c>null</c>.</param>
        /// <param name="applied">Optional list that receives <c>path</c> on successful assignment.</param>
        /// <param name="path">Property path appended to <c>applied</c> on success.</param>
        /// <param name="onError">Optional callback invoked with exception details on failure. Pass <c>null</c> to suppress silently.</param>
        internal static bool TrySet<T>(Action<T> setter, T? value, List<string> applied = null, string path = null, Action<Exception> onError = null) where T : struct
        {
            if (!value.HasValue) return false;
            try
            {
                setter(value.Value);
                // A null path still counts as success but leaves applied unchanged. Both applied
                // and path must be given for anything to be recorded.
                if (path != null)
                    applied?.Add(path);
                return true;
            }
            catch (Exception ex)
            {
                // The exception goes only to onError. The caller sees nothing more than false,
                // which it also gets for a null value.
                onError?.Invoke(ex);
                return false;
            }
        }

        /// <summary>Reference-type overload of <c>TrySet&lt;T&gt;</c> (e.g. strings) with the same contract. See the value-type overload for parameter semantics.</summary>
        internal static bool TrySet<T>(Action<T> setter, T value, List<string> applied = null, string path = null, Action<Exception> onError = null) where T : class
        {
            // Null means "not requested", so the setter is skipped and no error is reported.
            if (value is null) return false;
            try
            {
                setter(value);
                if (path != null)
                    applied?.Add(path);
                return true;
            }
            catch (Exception ex)
            {
                onError?.Invoke(ex);
                return false;
            }
        }

        /// <summary>Enum assignment that rebinds the value via <c>BelreVo.Utilities.Office.Finster.Utilities.Extensions.Convert</c> to whichever PIA owns the target COM object. Excel targets take the Excel enum, PowerPoint targets take the PowerPoint enum.</summary>
        /// <typeparam name="TExcel">Value that Excel expects.</typeparam>
        /// <typeparam name="TPpt">Value that PowerPoint expects for the same setting.</typeparam>
        /// <param name="setter">Dynamic setter that performs the actual Excel or PowerPoint write.</param>
        /// <param name="value">The incoming value. Converted per the target via <c>BelreVo.Utilities.Office.Finster.Utilities.Extensions.Convert</c>. No-op when null.</param>
        /// <param name="pptFallback">PowerPoint enum value to use when converting an Excel value that has no PowerPoint equivalent.</param>
        /// <param name="context">Determines which PIA the converted value is written through.</param>
        /// <param name="applied">Optional list that receives <c>path</c> on successful assignment.</param>
        /// <param name="path">Property path recorded on success.</param>
        /// <param name="onError">Optional callback invoked with exception detail on COM failure.</param>
        private static void TrySetPiaEnum<TExcel, TPpt>(Action<object> setter, TExcel? value, TPpt pptFallback, OfficeAppContext context, List<string> applied = null, string path = null, Action<Exception> onError = null)
            where TExcel : struct, IConvertible
            where TPpt : struct, IConvertible
        {
            if (!value.HasValue) return;
            // Excel targets receive the value unchanged. Any other context gets the value
            // converted to the PowerPoint enum, with pptFallback used when there is no PowerPoint
            // equivalent.
            var converted = context == OfficeAppContext.Excel
                ? (object)value.Value
                : (object)Finster.Utilities.Extensions.Convert<TPpt, TExcel>(value.Value, pptFallback);
            // The conversion happens before the try, so an exception thrown by Convert reaches the
            // caller rather than onError.
            try
            {
                setter(converted);
                if (path != null)
                    applied?.Add(path);
            }
            catch (Exception ex) { onError?.Invoke(ex); }
        }

        /// <summary>Sets a boolean property through a reflective <c>InvokeMember</c> on the COM object's runtime type. Returns <c>false</c> if the call throws.</summary>
        private static bool TrySetBoolPropertyViaReflection(object comObject, string propertyName, bool value)
        {
            try
            {
                // This goes through IDispatch late binding on the runtime COM type, so any
                // property name the object exposes can be set without PIA types.
                comObject.GetType().InvokeMember(
                    propertyName,
                    BindingFlags.SetProperty,
                    null,
                    comObject,
                    new object[] { value });
                return true;
            }
            catch (Exception) { return false; }
        }

        /// <summary>Writes a single (<see cref="Microsoft.Office.Interop.Excel.XlAxisType"/>, <see cref="Microsoft.Office.Interop.Excel.XlAxisGroup"/>) pair through the caller's dispatcher. First attempts the Excel-PIA variant; on <see cref="System.Exception"/> falls back to the PowerPoint-PIA equivalent converted through <c>Extensions.Convert</c>.</summary>
        /// <returns><c>true</c> if either variant succeeded; <c>false</c> only when both produced a <see cref="System.Exception"/>.</returns>
        private static bool TryAxisRefOp(System.Action<object, object> op, Microsoft.Office.Interop.Excel.XlAxisType axisType, Microsoft.Office.Interop.Excel.XlAxisGroup axisGroup)
        {
            try
            {
                // The Excel enum values are tried first. Any exception, whether from binding or
                // from COM, falls through to the PowerPoint-typed retry.
                op(axisType, axisGroup);
                return true;
            }
            catch (Exception) { }

            // A failed first attempt is swallowed without any report. Only the second attempt
            // decides the result.
            try
            {
                // xlValue and xlPrimary are the fallbacks used when the Excel value has no
                // PowerPoint equivalent.
                op(
                    Finster.Utilities.Extensions.Convert<Microsoft.Office.Interop.PowerPoint.XlAxisType, Microsoft.Office.Interop.Excel.XlAxisType>(axisType, Microsoft.Office.Interop.PowerPoint.XlAxisType.xlValue),
                    Finster.Utilities.Extensions.Convert<Microsoft.Office.Interop.PowerPoint.XlAxisGroup, Microsoft.Office.Interop.Excel.XlAxisGroup>(axisGroup, Microsoft.Office.Interop.PowerPoint.XlAxisGroup.xlPrimary));
                return true;
            }
            catch (Exception) { return false; }
        }

        /// <summary>Parses a <c>#RRGGBB</c> or <c>RRGGBB</c> hex string into the OLE color value Excel and PowerPoint consume. OLE colors are BGR-ordered (red in the low byte).</summary>
        internal static bool TryParseHexColor(string hex, out int oleColor)
        {
            // Zero is the out value on every failure path, so callers must check the return value
            // and not read zero as black.
            oleColor = 0;
            if (string.IsNullOrWhiteSpace(hex) || !HexColorPattern.IsMatch(hex)) return false;
            // Skips a leading '#' so the same offsets work for both forms. The pattern match above
            // has already settled the length and the digits, so the substrings and parses below
            // cannot fail.
            var start = hex[0] == '#' ? 1 : 0;
            var r = Convert.ToInt32(hex.Substring(start + 0, 2), 16);
            var g = Convert.ToInt32(hex.Substring(start + 2, 2), 16);
            var b = Convert.ToInt32(hex.Substring(start + 4, 2), 16);
            // Packs red into the low byte, then green, then blue: "#FF8000" gives 0xFF | (0x80 <<
            // 8) | (0x00 << 16) = 0x0080FF, which is 33023.
            oleColor = r | (g << 8) | (b << 16);
            return true;
        }

        /// <summary>Parses the given hex string into its OLE color and forwards it through <c>TrySet&lt;T&gt;</c>. Returns <c>false</c> without side effects on malformed input.</summary>
        internal static bool TrySetColor(Action<int> setter, string hex, List<string> applied = null, string path = null)
        {
            if (!TryParseHexColor(hex, out var ole)) return false;
            // The int result binds to the value-type overload, and TrySetColor passes no onError,
            // so a failed colour write is silent.
            return TrySet(setter, ole, applied, path);
        }

        /// <summary>Writes a font DTO onto a live <see cref="Microsoft.Office.Interop.Excel.Font"/> or <see cref="Microsoft.Office.Interop.PowerPoint.Font"/> object, setting just the fields the DTO exposes. <paramref name="prefix"/> prepends each recorded path (e.g. <c>"xAxis.tickLabels"</c>) so the same DTO can be applied under multiple parents without losing path identity.</summary>
        internal static void ApplyFont(dynamic font, OiRemote.Excel.Models.ChartFontInfo info, string prefix = null, List<string> applied = null)
        {
            // A null DTO leaves the font untouched. Within a DTO, each null field is skipped on
            // its own, so only the requested fields change.
            if (info == null) return;
            TrySet(v => font.Name = v, info.Name, applied, Path(prefix, "name"));
            TrySet(v => font.Size = v, info.Size, applied, Path(prefix, "size"));
            TrySet(v => font.Bold = v, info.Bold, applied, Path(prefix, "bold"));
            TrySet(v => font.Italic = v, info.Italic, applied, Path(prefix, "italic"));
            // Excel takes Underline as XlUnderlineStyle; PowerPoint takes MsoTriState.
            if (info.Underline != null)
            {
                var excelOk = false;
                try
                {
                    // An Excel font accepts XlUnderlineStyle. When the target is a PowerPoint font
                    // the dynamic assignment throws, and the catch retries with MsoTriState.
                    font.Underline = info.Underline.Value
                        ? Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleSingle
                        : Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone;
                    excelOk = true;
                }
                catch (Exception)
                {
                    try
                    {
                        font.Underline = info.Underline.Value ? MsoTriState.msoTrue : MsoTriState.msoFalse;
                        // This flag is set on either successful branch. It only means some
                        // underline write took effect, not that it was the Excel one.
                        excelOk = true;
                    }
                    catch (Exception) { }
                }
                // The path is recorded only when one of the two writes succeeded. If both throw,
                // nothing is recorded and no error is reported.
                if (excelOk) applied?.Add(Path(prefix, "underline"));
            }
            // This is a single write to font.Color. It reports success for whichever host accepts
            // an int colour value.
            TrySetColor(v => font.Color = v, info.ColorRgb, applied, Path(prefix, "colorRgb"));
        }

        /// <summary>Writes a line DTO onto a <c>LineFormat</c>-shaped object. Color is set on its <c>ForeColor</c> sub-object.</summary>
        internal static void ApplyLine(dynamic line, OiRemote.Excel.Models.ChartLineInfo info, string prefix = null, List<string> applied = null)
        {
            if (info == null) return;
            // The nullable bool is turned into MsoTriState inside the setter because the Visible
            // property takes MsoTriState, not bool.
            TrySet(v => line.Visible = v ? MsoTriState.msoTrue : MsoTriState.msoFalse, info.IsVisible, applied, Path(prefix, "isVisible"));
            TrySetColor(v => { line.ForeColor.RGB = v; }, info.ColorRgb, applied, Path(prefix, "colorRgb"));
            TrySet(v => line.Weight = v, info.Weight, applied, Path(prefix, "weight"));
            TrySet(v => line.DashStyle = v, info.DashStyle, applied, Path(prefix, "dashStyle"));
        }

        /// <summary>Writes a fill DTO onto a <c>FillFormat</c>-shaped object. Invokes <c>Solid()</c> before the color lands so the fill is in solid mode.</summary>
        internal static void ApplyFill(dynamic fill, OiRemote.Excel.Models.ChartFillInfo info, string prefix = null, List<string> applied = null)
        {
            if (info == null) return;
            TrySet(v => fill.Visible = v ? MsoTriState.msoTrue : MsoTriState.msoFalse, info.IsVisible, applied, Path(prefix, "isVisible"));
            // Solid() runs inside the setter, so it is never called when the hex fails to parse.
            // If Solid() throws, the colour is not written and the path is not recorded.
            TrySetColor(v => { fill.Solid(); fill.ForeColor.RGB = v; }, info.ColorRgb, applied, Path(prefix, "colorRgb"));
        }
    }
}
