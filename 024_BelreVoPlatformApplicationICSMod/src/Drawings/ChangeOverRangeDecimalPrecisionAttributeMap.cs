/*
 * Translates a decimal-precision option to and from two chart label format attributes. Writing
 * always fills both attributes: an automatic precision gets fixed automatic templates, and a
 * defined precision gets templates built from its digit count. Reading looks only at the second
 * attribute, so the first is output-only and its text never affects the parsed option.
 * GetMappedAttributeList names the same two attributes the writer fills.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class ChangeOverRangeDecimalPrecisionAttributeMap : ConfigurationOptionAttributeMap<DecimalPrecision>
    {
        public const string SeriesLabel1FormatAttributeName = "SeriesLabel1Format";
        public const string SeriesLabel2FormatAttributeName = "SeriesLabel2Format";

        /// <summary>
        /// Markup for the first label showing the last Y minus the first Y. It uses two decimals
        /// when the difference is above 1 or below -1 and four decimals otherwise.
        /// </summary>
        public const string SeriesLabel1AutoFormat =
            "<FDSIf COND=\"<FDSMath OP=\"GT\" L=\"<FDSMath OP=\"SUB\" L=\"<FDSLastY>\" R=\"<FDSFirstY>\">\" R=\"1\">\" TRUE=\"<FDSProperty type=\"FLOAT\" value=\"<FDSMath OP=\"SUB\" L=\"<FDSLastY>\" R=\"<FDSFirstY>\">\" format=\"#.2F\">\" FALSE=\"<FDSIf COND=\"<FDSMath OP=\"LT\" L=\"<FDSMath OP=\"SUB\" L=\"<FDSLastY>\" R=\"<FDSFirstY>\">\" R=\"-1\">\" TRUE=\"<FDSProperty type=\"FLOAT\" value=\"<FDSMath OP=\"SUB\" L=\"<FDSLastY>\" R=\"<FDSFirstY>\">\" format=\"#.2F\">\" FALSE=\"<FDSProperty type=\"FLOAT\" value=\"<FDSMath OP=\"SUB\" L=\"<FDSLastY>\" R=\"<FDSFirstY>\">\" format=\"#.4F\">\">\">";

        /// <summary>
        /// Appended to the first label in both modes. It is empty when either the first or last Y
        /// is zero or negative, and otherwise shows the relative change 100 * (last / first - 1)
        /// with a percent format.
        /// </summary>
        public const string SeriesLabel1PercentProperty =
            " <FDSIf COND=\"<FDSMath OP=\"OR\" L=\"<FDSMath OP=\"LTE\" L=\"<FDSFirstY>\" R=\"0\">  \" R=\"<FDSMath OP=\"LTE\" L=\"<FDSLastY>\" R=\"0\">\">\" TRUE=\"\" FALSE=\"<FDSProperty type=\"FLOAT\" value=\"<FDSMath OP=\"MUL\" L=\"100\" R=\"<FDSMath OP=\"SUB\" L=\"<FDSMath OP=\"DIV\" L=\"<FDSLastY>\" R=\"<FDSFirstY>\">\" R=\"1\">\">\" format=\"#.2%F\">\">";
        /// <summary>
        /// {0} receives the digit count, so precision 3 yields format="#.3F" inside the markup.
        /// </summary>
        public const string SeriesLabel1ExplicitFormatMask = "<FDSProperty type=\"FLOAT\" value=\"<FDSMath OP=\"SUB\" L=\"<FDSLastY>\" R=\"<FDSFirstY>\">\" format=\"#.{0}F\">";

        /// <summary>
        /// Compact form of the same two-or-four decimal rule. The reader compares against this
        /// exact text to recognise automatic precision, so changing it here changes what reads back
        /// as automatic.
        /// </summary>
        public const string SeriesLabel2AutoFormat = "[>1](#.2F):([<-1](#.2F):(#.4F))";

        public ChangeOverRangeDecimalPrecisionAttributeMap(ConfigurationOption<DecimalPrecision> defaultOption, ConfigurationOptionClassificationDescriptor classification)
            : base(defaultOption, classification)
        {
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(DecimalPrecision optionValue)
        {
            if (optionValue.IsAutomatic)
            {
                return new Dictionary<string, string>
                {
                    {
                        SeriesLabel1FormatAttributeName, SeriesLabel1AutoFormat
                        + SeriesLabel1PercentProperty
                    },
                    {
                        SeriesLabel2FormatAttributeName, SeriesLabel2AutoFormat
                    }
                };
            }
            else
            {
                // For precision 3 this gives "#.3F", which the reader later trims back to "3".
                var precisionString = "#." + optionValue.Precision.ToString("D") + "F";
                return new Dictionary<string, string>
                {
                    {
                        SeriesLabel1FormatAttributeName, string.Format(SeriesLabel1ExplicitFormatMask, optionValue.Precision)
                        + SeriesLabel1PercentProperty
                    },
                    {
                        SeriesLabel2FormatAttributeName, precisionString
                    }
                };
            }
        }

        protected override ConfigurationOption<DecimalPrecision> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues,
            DecimalPrecision currentOptionValue)
        {
            string precisionString;
            // The second label attribute is the only one read. When it is absent, null is returned
            // rather than a default.
            if (!attributeKeyValues.TryGetValue(SeriesLabel2FormatAttributeName, out precisionString))
            {
                return null;
            }

            if (precisionString == SeriesLabel2AutoFormat)
            {
                return new ConfigurationOption<DecimalPrecision>(Descriptor, DecimalPrecision.CreateAutomaticPrecision());
            }

            // Trim strips these characters only from the two ends, so "#.12F" becomes "12" while
            // any other surrounding text is left in place for the conversion.
            var precision = NaConvert.Convert<int>(precisionString.Trim(new[] {'.', '#', 'f', 'F'}));

            // Text that converts to NA.Val keeps the current precision instead of replacing it.
            if (precision == NA.Val)
            {
                return new ConfigurationOption<DecimalPrecision>(Descriptor, currentOptionValue);
            }

            return new ConfigurationOption<DecimalPrecision>(Descriptor, new DefinedDecimalPrecision(precision));
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            return new List <string>
            {
                SeriesLabel1FormatAttributeName,
                SeriesLabel2FormatAttributeName
            };
        }
    }
}
