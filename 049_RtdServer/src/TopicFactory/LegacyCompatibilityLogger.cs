/*
 * Records each use of a compatibility behaviour twice: once as a usage event carrying structured
 * properties, and once as an info log line. The enum value's description text and the caller's
 * optional source string go into both records.
 */
using System.Collections.Generic;
using System.ComponentModel;
using BelreVo.Utilities.Atlas;

namespace RtdServer.TopicFactory
{
    public static class LegacyCompatibilityLogger
    {
        public enum CompatibilityType
        {
            [Description("Empty parenthesis () encountered; forced to error to match Legacy")]
            EmptyParenthesis,

            [Description("Formula was passed more parameters than it accepts; ignored to match Legacy")]
            ExtraParameters,

            [Description("Formula was passed fewer parameters than it requires; ignored to match Legacy")]
            InsufficientParameters
        }

        /// <summary>
        /// Source defaults to an empty string, so callers with no context can still log. The same
        /// description and source values feed both the property dictionary and the text line, so
        /// the two records can be matched to each other.
        /// </summary>
        public static void LogCompatibilityUsage(CompatibilityType type, string source = "")
        {
            var description = EnumHelper.GetEnumDescription(type);
            var props = new Dictionary<string,string>
                            {
                                { "CompatibilityType", type.ToString() },
                                { "CompatibilityDescription", description },
                                { "Source", source}
                            };

            Log.Usage("CliveCompatibility", props);
            Log.Info("CliveCompatibility: " + description + ", Source= " + source);
        }
    }
}
