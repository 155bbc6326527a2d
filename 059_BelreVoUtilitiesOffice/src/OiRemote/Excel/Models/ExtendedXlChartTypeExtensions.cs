/*
 * Converts a chart type received as an object into ExtendedXlChartType, and maps any number the
 * enum does not declare to unknown.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.Windows;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public static class ExtendedXlChartTypeExtensions
    {
        internal static ExtendedXlChartType FromPia(object value)
        {
            // A null or non-numeric value throws here rather than reaching the unknown fallback.
            ExtendedXlChartType type = (ExtendedXlChartType)(int)(dynamic)value;

            if (!Enum.IsDefined(typeof(ExtendedXlChartType), type))
            {
                return ExtendedXlChartType.unknown;
            }

            return type;
        }
    }
}
