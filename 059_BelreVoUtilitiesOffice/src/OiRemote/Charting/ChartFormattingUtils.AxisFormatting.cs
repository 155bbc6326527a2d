using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    /// <summary>
    /// Utility method for charting. Sets formatting rules on excel chart axis objects that match the punch format. 
    /// </summary>
    internal static partial class ChartFormattingUtils
    {
        /// <summary>
        ///  Sets axis formatting based on list of Chart Axis props. Expects to be passed partioned list 
        ///  Value Axes List 
        ///  OR 
        ///  Category Axes List. 
        /// </summary>
        /// <param name="chartAxisList"> List of Axes. Should be no nulls.</param>
        /// <param name="excelAxisArray"> An array, of size <paramref name="chartAxisList"/>. </param>
        /// <param name="warnings"> A list that will be filled with user-friendly warning messages if issues are encountered.</param>
        public static void SetChartAxisFormatting(List<ChartAxisInfo> chartAxisList, IList<object> excelAxisArray, List<string> warnings)
        {
            // The loop runs over excelAxisArray, so chartAxisList must hold at least as many
            // entries in the same order; a shorter list throws at the index lookup.
            for (int i = 0; i < excelAxisArray.Count; i++)
            {
                dynamic axis = excelAxisArray[i];
                var info = chartAxisList[i];

                // Explicit scale values are written before the IsAuto flags, so a true flag set
                // afterwards hands the limit back to Excel.
                axis.MinimumScale = info.Minimum;
                axis.MaximumScale = info.Maximum;
                axis.MajorUnit = info.MajorUnit;
                axis.MinorUnit = info.MinorUnit;

                // A null Minimum/MaximumIsAuto falls back to automatic scaling, while a null
                // IsReversed means normal plot order.
                axis.MinimumScaleIsAuto = info.MinimumIsAuto ?? true;
                axis.MaximumScaleIsAuto = info.MaximumIsAuto ?? true;
                axis.MajorUnitIsAuto = info.MajorUnitIsAuto;
                axis.MinorUnitIsAuto = info.MinorUnitIsAuto;

                axis.HasMajorGridlines = info.HasMajorGridLines;
                axis.HasMinorGridlines = info.HasMinorGridLines;
                axis.ReversePlotOrder = info.IsReversed.GetValueOrDefault();

                // ScaleType, CategoryType, DisplayUnit and BaseUnit do not apply to every axis
                // type; each failure only adds a warning and the remaining settings are still
                // applied.
                try
                {
                    axis.ScaleType = info.ScaleType;
                }
                catch (Exception e)
                {
                    // warnings may be null, in which case the message is dropped.
                    warnings?.Add(string.Format("ScaleType not applicable to axis (type={0}).", info.AxisType));
                }

                try
                {
                     axis.CategoryType = info.CategoryType; 
                } catch (Exception e)
                {
                    warnings?.Add(string.Format("CategoryType not applicable to axis (type={0}).", info.AxisType));
                }

                 try{
                    axis.DisplayUnit = info.DisplayUnit;
                }catch (Exception e)
                {
                    warnings?.Add(string.Format("DisplayUnit not applicable to axis (type={0}).", info.AxisType));
                }

                axis.HasDisplayUnitLabel = info.HasDisplayUnitLabel;

                axis.TickLabels.NumberFormat = info.NumberFormat;
                axis.TickLabelPosition = info.TickLabelPosition;
                axis.TickMarkSpacing = info.TickMarkSpacing;
                axis.TickLabelSpacing = info.TickLabelSpacing;
                axis.MajorTickMark = info.MajorTickMark;
                axis.MinorTickMark = info.MinorTickMark;

                // A null CrossesAt becomes 0. Writing CrossesAt switches the axis to custom
                // crossing, so Crosses is written after it and decides the final mode.
                axis.CrossesAt = info.CrossesAt.GetValueOrDefault();
                axis.Crosses = info.Crosses;

                try
                {

                    axis.BaseUnit = info.BaseUnit; 
                }
                catch (Exception e)
                {
                    warnings?.Add(string.Format("BaseUnit not applicable to axis (type={0}).", info.AxisType));
                }
                
                // BaseUnitIsAuto is set outside the try block, so a failure here ends the whole
                // call, unlike the guarded settings above.
                axis.BaseUnitIsAuto = info.BaseUnitIsAuto;
            }
        }
    }
}
