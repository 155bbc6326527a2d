/*
 * Builds the string key/value attribute sets that configure crosshair labels on the chart's X, Y,
 * Y2 and Y3 axes. Each key is an axis name followed by a suffix chosen through one switch, so "Y2"
 * with LabelEnabled becomes "Y2CrosshairsLabel". One public path gives, per axis, whether its
 * label is on and what text it shows. The other gives a dictionary of fixed styling defaults. The
 * two sets use different suffixes, so their keys never overlap when merged.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Helper class for creating attributes for onaxis crosshair labels to pass to FDS Chart
    /// </summary>
    public static class OnAxisCrosshairsAttributesHelper
    {
        /// <summary>
        /// Logical label attributes. Each maps to one key suffix in
        /// GetOnAxisCrosshairLabelAttribute, and a member added here without a case there makes
        /// that lookup throw.
        /// </summary>
        private enum OnAxisCrosshairLabelAttributeType
        {
            LabelEnabled,
            LabelText,
            LabelShowText,
            LabelTextBox,
            LabelTextBoxBackgroundColor,
            LabelTextBoxForegroundStyle,
            LabelFontWeight,
            LabelFontColor,
            LabelTextBoxDisplayStyle,
            LabelDrawnWithoutAxisLabels
        }

        /// <summary>
        /// Always returns eight pairs in fixed order: the enabled flag and then the text, for X, Y,
        /// Y2 and Y3 in turn. An axis is enabled only when labelsOn is true and its exact,
        /// case-sensitive name is in the matching list. Only "X" is looked for in xAxesToEnable,
        /// and other names in either list are ignored.
        /// </summary>
        public static IEnumerable<KeyValuePair<string, string>> GetOnAxisCrosshairLabelAttributes(string seriesNameForLabelText, bool labelsOn, IEnumerable<string> yAxesToEnable, IEnumerable<string> xAxesToEnable)
        {
            Contract.Requires(seriesNameForLabelText != null);
            Contract.Requires(yAxesToEnable != null);
            Contract.Requires(xAxesToEnable != null);

            var attributes = new List<KeyValuePair<string, string>>();

            // A disabled axis still gets both keys, with "False" and empty text, so the output
            // holds the same keys whatever the inputs.
            if (labelsOn && xAxesToEnable.Contains("X"))
            {
                attributes.Add(new KeyValuePair<string, string>("X" + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelEnabled), "True"));
                // The text nests an FDSCrosshairIndex property as the index of an FDSDataX
                // property, both referring to seriesNameForLabelText exactly as given.
                attributes.Add(new KeyValuePair<string, string>("X" + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelText),
                                                                "<FDSProperty name=\"FDSDataX\" dimension=\"0\" object=\"" + seriesNameForLabelText + "\"" +
                                                                " index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"" + seriesNameForLabelText + "\">\">"));
            }
            else
            {
                attributes.Add(new KeyValuePair<string, string>("X" + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelEnabled), "False"));
                attributes.Add(new KeyValuePair<string, string>("X" + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelText), ""));
            }

            // Each Y axis is decided on its own. For example, labelsOn true with yAxesToEnable
            // {"Y2"} gives "False" for Y and Y3 and "True" for Y2.
            attributes.AddRange(GetOnAxisCrosshairLabelYAxisAttributes(labelsOn && yAxesToEnable.Contains("Y"), "Y"));
            attributes.AddRange(GetOnAxisCrosshairLabelYAxisAttributes(labelsOn && yAxesToEnable.Contains("Y2"), "Y2"));
            attributes.AddRange(GetOnAxisCrosshairLabelYAxisAttributes(labelsOn && yAxesToEnable.Contains("Y3"), "Y3"));
                
            return attributes;
            
        }

        /// <summary>
        /// Builds the enabled/text pair for one Y axis. Unlike X, the text carries no series name,
        /// only the crosshair-value markup with its format string.
        /// </summary>
        private static IEnumerable<KeyValuePair<string, string>> GetOnAxisCrosshairLabelYAxisAttributes(bool labelsOn, string yAxisName)
        {
            var attributes = new List<KeyValuePair<string, string>>();

            if (labelsOn)
            {
                attributes.Add(new KeyValuePair<string, string>(yAxisName + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelEnabled), "True"));
                attributes.Add(new KeyValuePair<string, string>(yAxisName + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelText),
                                                                "<FDSProperty name=\"FDSCrosshairValue\" format = \"#.2f\">"));
            }
            else
            {
                attributes.Add(new KeyValuePair<string, string>(yAxisName + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelEnabled), "False"));
                attributes.Add(new KeyValuePair<string, string>(yAxisName + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelText), ""));
            }

            return attributes;
        }

        /// <summary>
        /// Builds a new dictionary on each call, with seven styling keys for X and eight for each
        /// of Y, Y2 and Y3, which is 31 entries in all.
        /// </summary>
        public static Dictionary<string, string> GetOnAxisCrosshairLabelDefaultAttributes()
        {
            var attributes = new Dictionary<string, string>();

            GetOnAxisCrosshairLabelDefaultXAxisAttributes(attributes);
            GetOnAxisCrosshairLabelDefaultYAxisAttributes(attributes, "Y");
            GetOnAxisCrosshairLabelDefaultYAxisAttributes(attributes, "Y2");
            GetOnAxisCrosshairLabelDefaultYAxisAttributes(attributes, "Y3");
            
            return attributes;
        }

        private static void GetOnAxisCrosshairLabelDefaultXAxisAttributes(Dictionary<string, string> attributes)
        {
            GetOnAxisCrosshairLabelDefaultAttributes(attributes, "X");
        }

        private static void GetOnAxisCrosshairLabelDefaultYAxisAttributes(Dictionary<string, string> attributes, string yAxis)
        {
            GetOnAxisCrosshairLabelDefaultAttributes(attributes, yAxis);
            // Only Y axes receive the display-style key; X never gets it.
            attributes[yAxis + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelTextBoxDisplayStyle)] = "6";
        }

        /// <summary>
        /// Writes through the indexer, so calling again for the same axis overwrites existing
        /// values instead of throwing on duplicate keys.
        /// </summary>
        private static void GetOnAxisCrosshairLabelDefaultAttributes(Dictionary<string, string> attributes, string axis)
        {
            attributes[axis + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelShowText)] = "True";
            attributes[axis + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelTextBox)] = "True";
            attributes[axis + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelFontWeight)] = "700";
            attributes[axis + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelFontColor)] = "16777215";
            attributes[axis + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelTextBoxBackgroundColor)] = "4934475";
            attributes[axis + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelTextBoxForegroundStyle)] = "5";
            attributes[axis + GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType.LabelDrawnWithoutAxisLabels)] = "False";
        }

        /// <summary>
        /// This is the single source of key suffixes; callers put the axis name in front.
        /// </summary>
        private static string GetOnAxisCrosshairLabelAttribute(OnAxisCrosshairLabelAttributeType type)
        {
            switch (type)
            {
                case OnAxisCrosshairLabelAttributeType.LabelEnabled:
                    return "CrosshairsLabel";
                case OnAxisCrosshairLabelAttributeType.LabelText:
                    return "CrosshairsLabelText";
                case OnAxisCrosshairLabelAttributeType.LabelShowText:
                    return "CrosshairsLabelShowText";
                case OnAxisCrosshairLabelAttributeType.LabelTextBox:
                    return "CrosshairsLabelTextBox";
                case OnAxisCrosshairLabelAttributeType.LabelTextBoxBackgroundColor:
                    return "CrosshairsLabelTextBoxBGColor";
                case OnAxisCrosshairLabelAttributeType.LabelTextBoxForegroundStyle:
                    return "CrosshairsLabelTextBoxFGStyle";
                case OnAxisCrosshairLabelAttributeType.LabelFontWeight:
                    return "CrosshairsLabelFontWeight";
                case OnAxisCrosshairLabelAttributeType.LabelFontColor:
                    return "CrosshairsLabelFontColor";
                case OnAxisCrosshairLabelAttributeType.LabelTextBoxDisplayStyle:
                    return "CrosshairsLabelTextBoxDisplayStyle";
                case OnAxisCrosshairLabelAttributeType.LabelDrawnWithoutAxisLabels:
                    return "CrosshairsLabelDrawnWithoutAxisLabels";
                default:
                    // Reached only for a value outside the enum's named members, such as an
                    // integer cast to the enum.
                    throw new ArgumentException();
            }
        }

    }
}
