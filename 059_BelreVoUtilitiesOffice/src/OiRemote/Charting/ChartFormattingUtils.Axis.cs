/*
 * Applies one ChartAxisInfo to a chart object reached through dynamic COM calls, so the same code
 * can drive Excel or PowerPoint charts. It first optionally toggles the axis on or off, then
 * resolves the axis through TryAxisRefOp and stops with a warning if no axis comes back. Title,
 * scale, unit, tick, crossing and time-unit settings go through the shared TrySet and
 * TrySetPiaEnum helpers, passing the Excel and PowerPoint enum types along with the context. Fonts
 * and lines are applied last through the local TrySilent wrapper, which turns any exception into a
 * fixed warning. The optional applied and warnings lists are only appended to, and either may be
 * null.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    using ExcelInterop = Microsoft.Office.Interop.Excel;
    using PowerPointInterop = Microsoft.Office.Interop.PowerPoint;

    /// <summary>
    /// Translates OiRemote's PIA-free chart *Info model classes into PIA COM assignments.
    ///
    /// Pattern: every sub-style family is wrapped so that an unsupported assignment on one surface
    /// does not abort the rest of the model.
    /// Each unsupported field is recorded with a clear "not applicable" warning rather than thrown.
    /// </summary>
    internal static partial class ChartFormattingUtils
    {
        /// <summary>
        /// Toggles HasAxis, sets HasTitle/AxisTitle text, applies scale + gridlines + tick label font, and walks AxisLine.
        /// Caller passes the COM chart (Excel or PowerPoint); we work dynamically.
        /// </summary>
        internal static void ApplyAxis(
            dynamic chart,
            ChartAxisInfo info,
            OfficeAppContext context,
            List<string> applied = null,
            List<string> warnings = null)
        {
            if (info == null)
            {
                return;
            }

            if (info.Enabled.HasValue)
            {
                if (!TryAxisRefOp(
                        (typ, grp) => {
                            try
                            {
                                // A null group selects the one-argument HasAxis indexer and
                                // anything else the two-argument form; exceptions are swallowed
                                // here, so the warning below depends only on what TryAxisRefOp
                                // returns.
                                if (grp == null) chart.HasAxis[typ] = info.Enabled.Value;
                                else chart.HasAxis[typ, grp] = info.Enabled.Value;
                            }
                            catch { }
                        },
                        info.AxisType, info.AxisGroup))
                {
                    warnings?.Add($"Could not toggle HasAxis for (type={info.AxisType}, group={info.AxisGroup}).");
                }
            }

            // The variable is captured by the lambda below and gets its value only when
            // TryAxisRefOp invokes that callback with the resolved type and group.
            dynamic axis = null;
            if (!TryAxisRefOp(
                    (typ, grp) => axis = grp == null ? chart.Axes[typ] : chart.Axes[typ, grp],
                    info.AxisType, info.AxisGroup))
            {
                warnings?.Add($"Axis (type={info.AxisType}, group={info.AxisGroup}) not available on this chart.");
                // Returning here leaves the applied list untouched, so only axes that were
                // actually resolved are reported as applied.
                return;
            }

            TrySet(v => axis.HasTitle = v, info.HasTitle);
            // HasTitle is read back from the axis rather than taken from info, so text is written
            // when a title exists, whether it was just enabled or was already there; comparing
            // with true keeps the dynamic result usable in the condition.
            if (info.TitleText != null && axis.HasTitle == true)
            {
                // Caption is tried first and Text is the fallback; if both fail, the title text is
                // dropped without adding any warning.
                try { axis.AxisTitle.Caption = info.TitleText; }
                catch (Exception) { try { axis.AxisTitle.Text = info.TitleText; } catch { /* Nothing*/ } }
            }

            TrySet(v => axis.MinimumScale = v, info.MinimumScale);
            TrySet(v => axis.MaximumScale = v, info.MaximumScale);
            TrySet(v => axis.MajorUnit = v, info.MajorUnit);
            TrySet(v => axis.MinorUnit = v, info.MinorUnit);
            // The IsAuto flags are written after the explicit scale values, so when both are
            // supplied the flag is the last write to the axis.
            TrySet(v => axis.MinimumScaleIsAuto = v, info.MinimumScaleIsAuto);
            TrySet(v => axis.MaximumScaleIsAuto = v, info.MaximumScaleIsAuto);
            TrySet(v => axis.MajorUnitIsAuto = v, info.MajorUnitIsAuto);
            TrySet(v => axis.MinorUnitIsAuto = v, info.MinorUnitIsAuto);
            TrySet(v => axis.HasMajorGridlines = v, info.HasMajorGridlines);
            TrySet(v => axis.HasMinorGridlines = v, info.HasMinorGridlines);
            TrySet(v => axis.ReversePlotOrder = v, info.ReversePlotOrder);

            // Scale, category and display-unit failures report the exception message to warnings,
            // while the tick-position, tick-mark and crossing calls below pass no error callback.
            TrySetPiaEnum<ExcelInterop.XlScaleType, PowerPointInterop.XlScaleType>(
                v => axis.ScaleType = v, info.ScaleType, PowerPointInterop.XlScaleType.xlScaleLinear,
                context, null, null, ex => warnings?.Add(ex.Message));
            TrySetPiaEnum<ExcelInterop.XlCategoryType, PowerPointInterop.XlCategoryType>(
                v => axis.CategoryType = v, info.CategoryType, PowerPointInterop.XlCategoryType.xlAutomaticScale,
                context, null, null, ex => warnings?.Add(ex.Message));
            TrySetPiaEnum<ExcelInterop.XlDisplayUnit, PowerPointInterop.XlDisplayUnit>(
                v => axis.DisplayUnit = v, info.DisplayUnit, PowerPointInterop.XlDisplayUnit.xlHundreds,
                context, null, null, ex => warnings?.Add(ex.Message));
            TrySet(v => axis.HasDisplayUnitLabel = v, info.HasDisplayUnitLabel);
            // The number format is set on the TickLabels sub-object, not on the axis itself.
            TrySet(v => axis.TickLabels.NumberFormat = v, info.NumberFormat);

            TrySetPiaEnum<ExcelInterop.XlTickLabelPosition, PowerPointInterop.XlTickLabelPosition>(
                v => axis.TickLabelPosition = v, info.TickLabelPosition, PowerPointInterop.XlTickLabelPosition.xlTickLabelPositionNextToAxis,
                context, null, null, null);
            TrySet(v => axis.TickMarkSpacing = v, info.TickMarkSpacing);
            TrySet(v => axis.TickLabelSpacing = v, info.TickLabelSpacing);
            TrySetPiaEnum<ExcelInterop.XlTickMark, PowerPointInterop.XlTickMark>(
                v => axis.MajorTickMark = v, info.MajorTickMark, PowerPointInterop.XlTickMark.xlTickMarkOutside,
                context, null, null, null);
            TrySetPiaEnum<ExcelInterop.XlTickMark, PowerPointInterop.XlTickMark>(
                v => axis.MinorTickMark = v, info.MinorTickMark, PowerPointInterop.XlTickMark.xlTickMarkNone,
                context, null, null, null);
            // CrossesAt switches the axis to custom crossing, so Crosses is set after it and
            // decides the final mode.
            TrySet(v => axis.CrossesAt = v, info.CrossesAt);
            TrySetPiaEnum<ExcelInterop.XlAxisCrosses, PowerPointInterop.XlAxisCrosses>(
                v => axis.Crosses = v, info.Crosses, PowerPointInterop.XlAxisCrosses.xlAxisCrossesAutomatic,
                context, null, null, null);

            // Like the scale-type call, a base-unit failure adds the exception message to
            // warnings. BaseUnitIsAuto is set after it, so a supplied auto flag is the final
            // write.
            TrySetPiaEnum<ExcelInterop.XlTimeUnit, PowerPointInterop.XlTimeUnit>(
                v => axis.BaseUnit = v, info.BaseUnit, PowerPointInterop.XlTimeUnit.xlDays,
                context, null, null, ex => warnings?.Add(ex.Message));
            TrySet(v => axis.BaseUnitIsAuto = v, info.BaseUnitIsAuto);

            if (info.TickLabelFont != null)
            {
                // TickLabels.Font is reached inside the lambda, so a missing TickLabels object is
                // caught by TrySilent as well.
                TrySilent(() => ApplyFont(axis.TickLabels.Font, info.TickLabelFont),
                    $"TickLabels font not applicable to axis (type={info.AxisType}, group={info.AxisGroup}).");
            }

            // This uses the same read-back HasTitle check as the title text, so no title font is
            // applied to an axis without a title.
            if (info.TitleFont != null && axis.HasTitle == true)
            {
                TrySilent(() => ApplyFont(axis.AxisTitle.Font, info.TitleFont),
                    $"Title font not applicable to axis (type={info.AxisType}, group={info.AxisGroup}).");
            }

            if (info.AxisLine != null)
            {
                TrySilent(() => ApplyLine(axis.Border, info.AxisLine),
                    $"Axis line not applicable to axis (type={info.AxisType}, group={info.AxisGroup}).");
            }

            if (info.MajorGridLine != null)
            {
                // Gridlines are switched on before their border is styled, which overrides an
                // earlier HasMajorGridlines false whenever a MajorGridLine style is supplied.
                TrySet<bool>(v => axis.HasMajorGridlines = v, true);
                TrySilent(() => ApplyLine(axis.MajorGridlines.Border, info.MajorGridLine),
                    $"MajorGridlines not applicable to axis (type={info.AxisType}, group={info.AxisGroup}).");
            }

            if (info.MinorGridLine != null)
            {
                // This has the same effect for minor gridlines: a MinorGridLine style forces
                // HasMinorGridlines on, even after an earlier false.
                TrySet<bool>(v => axis.HasMinorGridlines = v, true);
                TrySilent(() => ApplyLine(axis.MinorGridlines.Border, info.MinorGridLine),
                    $"MinorGridlines not applicable to axis (type={info.AxisType}, group={info.AxisGroup}).");
            }

            // This entry is added even when some of the settings above only produced warnings.
            applied?.Add($"axis[{info.AxisType},{info.AxisGroup}]");

            // Any exception from the action is replaced by the given warning text, and the
            // exception's own message is discarded. With a null warnings list, the failure passes
            // silently.
            void TrySilent(Action action, string warning)
            {
                try
                {
                    action();
                }
                catch (Exception)
                {
                    warnings?.Add(warning);
                }
            }
        }
    }
}
