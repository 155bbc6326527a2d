/*
 * Holds a data item's formatting metadata and maps it to an Excel number-format string. Text items
 * get "@" and Date items get "General". Every other data type picks a format by unit label from
 * one of three nine-entry lists, indexed by PreferredDecimal. If PreferredDecimal is out of range,
 * the list's default entry is used instead. An Other unit label can be asked to return "General"
 * in place of its list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class DataItemFormat
    {
        public enum DataTypeEnum
        {
            Other = 0,
            Number = 1,
            Text = 2,
            Date = 3,
        }

        public enum UnitLabelEnum
        {
            Other = 0,
            Multiple = 1,
            Percent = 2,
        }

        public readonly DataTypeEnum DataType;
        public readonly UnitLabelEnum UnitLabel;
        /// <summary>
        /// The default of -1, and any value outside 0 to 8, makes the lookup fall back to the
        /// default index.
        /// </summary>
        public readonly int PreferredDecimal;
        public readonly float Scaling;
        public readonly string ScalingCategory;
        public readonly string[] DatalinkIds;
        public readonly string Category;

        /// <summary>
        /// Each default picks index 1, the one-decimal entry: "0.0x…", "0.0%…" and "#,##0.0…".
        /// </summary>
        private const int DefaultMultipleFormatIndex = 1;
        private const int DefaultPercentFormatIndex = 1;
        private const int DefaultOtherFormatIndex = 1;

        private const string GeneralNumberFormat = "General";
        private const string TextNumberFormat = "@";

        public DataItemFormat(string dataType, string unitLabel, int preferredDecimal = -1, float scaling = -1,
            string scalingCategory = null, string[] datalinkIds = null, string category = "0")
        {
            DataType = EnumHelper.EnumFromString<DataTypeEnum>(dataType);
            UnitLabel = EnumHelper.EnumFromString<UnitLabelEnum>(unitLabel);
            DatalinkIds = datalinkIds;
            PreferredDecimal = preferredDecimal;
            Scaling = scaling;
            ScalingCategory = scalingCategory;
            Category = category;
        }

        public enum NumberFormatType
        {
            NumericWithDecimals,
            General,
        }

        public string GetExcelNumberFormat(NumberFormatType defaultNumberFormat = NumberFormatType.NumericWithDecimals)
        {
            if (DataType == DataTypeEnum.Text)
            {
                return TextNumberFormat;
            }
            if (DataType == DataTypeEnum.Date)
            {
                return GeneralNumberFormat;
            }

            // For example, PreferredDecimal 3 with the Percent label gives
            // "0.000%_);(0.000%);0.000%_);@_)". PreferredDecimal 12 fails the bounds check and
            // gives the index 1 entry.
            Func<IList<string>, int, string> getFormatFromPreferredDecimal = (formatList, defaultFormatIndex) =>
                PreferredDecimal >= 0 && PreferredDecimal < formatList.Count ?
                    formatList[PreferredDecimal] :
                    formatList[defaultFormatIndex];

            switch (UnitLabel)
            {
                case UnitLabelEnum.Multiple:
                    return getFormatFromPreferredDecimal(_multipleFormats, DefaultMultipleFormatIndex);
                case UnitLabelEnum.Other:
                    // A General request applies only to the Other label; Multiple and Percent
                    // ignore the requested default.
                    return defaultNumberFormat == NumberFormatType.General ? GeneralNumberFormat : getFormatFromPreferredDecimal(_otherFormats, DefaultOtherFormatIndex);
                case UnitLabelEnum.Percent:
                    return getFormatFromPreferredDecimal(_percentFormats, DefaultPercentFormatIndex);
                default:
                    return GeneralNumberFormat;
            }
        }

        /// <summary>
        /// Each entry has four Excel sections: positive, negative in parentheses, zero, and text.
        /// "_)" pads by the width of ")" so positive values line up with parenthesized negatives.
        /// The index equals the number of decimal places.
        /// </summary>
        private static IList<string> _multipleFormats = new List<string>()
        {
            "0x_);(0x);0x_);@_)",
            "0.0x_);(0.0x);0.0x_);@_)",
            "0.00x_);(0.00x);0.00x_);@_)",
            "0.000x_);(0.000x);0.000x_);@_)",
            "0.0000x_);(0.0000x);0.0000x_);@_)",
            "0.00000x_);(0.00000x);0.00000x_);@_)",
            "0.000000x_);(0.000000x);0.000000x_);@_)",
            "0.0000000x_);(0.0000000x);0.0000000x_);@_)",
            "0.00000000x_);(0.00000000x);0.00000000x_);@_)",
        };

        private static IList<string> _percentFormats = new List<string>()
        {
            "0%_);(0%);0%_);@_)",
            "0.0%_);(0.0%);0.0%_);@_)",
            "0.00%_);(0.00%);0.00%_);@_)",
            "0.000%_);(0.000%);0.000%_);@_)",
            "0.0000%_);(0.0000%);0.0000%_);@_)",
            "0.00000%_);(0.00000%);0.00000%_);@_)",
            "0.000000%_);(0.000000%);0.000000%_);@_)",
            "0.0000000%_);(0.0000000%);0.0000000%_);@_)",
            "0.00000000%_);(0.00000000%);0.00000000%_);@_)",
        };

        private static IList<string> _otherFormats = new List<string>()
        {
            "#,##0_);(#,##0);#,##0_);@_)",
            "#,##0.0_);(#,##0.0);#,##0.0_);@_)",
            "#,##0.00_);(#,##0.00);#,##0.00_);@_)",
            "#,##0.000_);(#,##0.000);#,##0.000_);@_)",
            "#,##0.0000_);(#,##0.0000);#,##0.0000_);@_)",
            "#,##0.00000_);(#,##0.00000);#,##0.00000_);@_)",
            "#,##0.000000_);(#,##0.000000);#,##0.000000_);@_)",
            "#,##0.0000000_);(#,##0.0000000);#,##0.0000000_);@_)",
            "#,##0.00000000_);(#,##0.00000000);#,##0.00000000_);@_)",
        };
    }
}
