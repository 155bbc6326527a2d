/*
 * Collects, in its constructor, the state needed to rebuild one template series: its catalog
 * variable, series id, label, axis and attribute lists. The variable is found by series name, and
 * its Type becomes the series id. That id decides whether a DRAWSTYLE attribute is dropped while
 * the template attributes are parsed into a label, an axis number and user attribute strings.
 * Every property is read-only once construction finishes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using JetBrains.Annotations;
using Series = BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Series;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer
{
    internal sealed class SeriesStateGatherer
    {
        public SeriesStateGatherer([NotNull] Series series, [NotNull] IDictionary<string, IcsVariable> variableMap, bool chartIsNew, bool isPrototypeTemplate)
        {
            Contract.Requires(series != null);
            Contract.Requires(variableMap != null);

            // A series with no catalog entry gets a null variable and an empty series id.
            IcsVariable = GetIcsVariable(series, variableMap);
            SeriesId = (IcsVariable != null) ? IcsVariable.Type : string.Empty;

            var tuple = GetLabelAxisAndAttributes(SeriesId, chartIsNew, isPrototypeTemplate, series);
            Label = tuple.Label;
            UserAttributes = tuple.UserAttributes;
            ApplicationAttributes = tuple.ApplicationAttributes;
            Axis = tuple.Axis;
        }

        public string Label { get; private set; }

        public string SeriesId { get; private set; }

        public int Axis { get; private set; }

        public IList<string> UserAttributes { get; private set; }

        public IList<string> ApplicationAttributes { get; private set; }

        public IcsVariable IcsVariable { get; private set; }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return string.Format("Series State Gatherer: Label: {0} | Axis: {1} | IcsVariable: {2}", Label, Axis, IcsVariable);
        }

        private static IcsVariable GetIcsVariable(Series series, IDictionary<string, IcsVariable> variableMap)
        {
            Contract.Requires(series != null);
            Contract.Requires(variableMap != null);

            IcsVariable icsVariable;
            return variableMap.TryGetValue(series.Name, out icsVariable) ? icsVariable : null;
        }

        private static LabelAxisAttributesTuple GetLabelAxisAndAttributes(string seriesId, bool chartIsNew, bool isPrototypeTemplate, Series series)
        {
            Contract.Requires(seriesId != null);
            Contract.Requires(series != null);

            // The comparison is ordinal. Only the exact id 'Price', on a new chart built from a
            // prototype template, drops the DRAWSTYLE attribute.
            var usePriceDrawstyle = string.Equals(seriesId, "Price") && chartIsNew && isPrototypeTemplate;
            IList<string> userAttributes = new List<string>();
            // These are the defaults when no LABEL or ONYAXIS attribute exists: an empty label and
            // axis 0.
            string label = string.Empty;
            var axis = 0;

            foreach (var attribute in series.Attributes.Select(FdsChartUtilities.GenerateAttributePair))
            {
                var key = attribute.Key;
                var value = attribute.Value;

                // A skipped attribute is also left out of the user attribute list.
                if (usePriceDrawstyle && string.Equals(key, "DRAWSTYLE", System.StringComparison.OrdinalIgnoreCase)) { continue; }

                userAttributes.Add(Attributes.GetAttrAsString(attribute));

                // Keys match case-insensitively, and when there are several LABEL attributes the
                // last one wins.
                if (string.Equals(key, "LABEL", System.StringComparison.OrdinalIgnoreCase))
                {
                    label = value;
                }
                else if (string.Equals(key, "ONYAXIS", System.StringComparison.OrdinalIgnoreCase))
                {
                    if (string.Equals(value, "Y", System.StringComparison.OrdinalIgnoreCase))
                    {
                        axis = 0;
                    }
                    else
                    {
                        // Reads only the second character, so 'Y2' gives axis 2 and 'Y12' gives 1.
                        // Any value other than 'Y' therefore needs at least two characters.
                        value = value.Substring(1, 1);
                        // A non-digit second character makes TryParse set axis to 0.
                        int.TryParse(value, out axis);
                    }
                }
            }

            // Application attributes are copied into a new list, separate from the template's
            // sequence.
            return new LabelAxisAttributesTuple(label, axis, userAttributes, series.AppAttributes.ToList());
        }

        /// <summary>
        /// Exposes the four parsed results under readable names instead of Item1 to Item4.
        /// </summary>
        private sealed class LabelAxisAttributesTuple : Tuple<string, int, IList<string>, IList<string>>
        {
            public LabelAxisAttributesTuple(string label, int axis, IList<string> userAttributes, IList<string> applicationAttributes) : base(label, axis, userAttributes, applicationAttributes)
            {
            }

            public string Label
            {
                get { return Item1; }
            }

            public int Axis
            {
                get { return Item2; }
            }

            public IList<string> UserAttributes
            {
                get { return Item3; }
            }

            public IList<string> ApplicationAttributes
            {
                get { return Item4; }
            }
        }
    }
}
