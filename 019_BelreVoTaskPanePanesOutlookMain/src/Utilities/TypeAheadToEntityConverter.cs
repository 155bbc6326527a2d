/*
 * Turns a typeahead result item into an Entity using per-category field configuration. Configured
 * snake_case field names are converted to property names and read from the item by reflection: one
 * for the identity, one for the name, and any number of templated extra fields. Any absent
 * configuration or property, or an empty identity or name, makes GetEntity return null rather than
 * a partial entity.
 */
using BelreVo.Platform.Presentation.Typeahead;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;


namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public class TypeAheadToEntityConverter
    {
        private readonly OutlookStandardPanelInfo _configInfo;

        public TypeAheadToEntityConverter(OutlookStandardPanelInfo configInfo)
        {
            _configInfo = configInfo;
        }

        /// <summary>
        /// Joins underscore-separated words, upper-casing each first letter; "uid" and "id" after
        /// the first word are fully upper-cased, as is "usd" right after exactly "Revenue".
        /// Examples: "entity_id" gives "EntityID", "revenue_usd" gives "RevenueUSD",
        /// "total_revenue_usd" gives "TotalRevenueUsd", and "id" alone gives "Id"; only underscores
        /// gives null.
        /// </summary>
        public static string? ConvertFieldNameToPropertyName(string name)
        {
            var builder = new StringBuilder();
            var words = name.Split('_');
            foreach (var word in words)
            {
                if (word.Length <= 0)
                {
                    continue;
                }

                if (builder.Length > 1 && (word.Equals("uid") || word.Equals("id") || word.Equals("usd") && builder.ToString().Equals("Revenue")))
                {
                    builder.Append(word.ToUpperInvariant());
                    continue;
                }

                builder.Append(char.ToUpperInvariant(word[0]));
                if (word.Length > 1)
                {
                    builder.Append(word, 1, word.Length - 1);
                }
            }

            return builder.Length > 0 ? builder.ToString() : null;
        }

        private IDictionary<string, string> FetchItemExtraFields(OutlookStandardPanelEntityInfo entityInfo, TypeaheadDataSetItem item, System.Type type)
        {
            IDictionary<string, string> result = new Dictionary<string, string>();
            var builder = new StringBuilder();
            // Each match is a ${field} placeholder plus any directly following run of letters,
            // digits, underscores, hyphens and spaces, kept as literal separator text. For
            // "${ticker} - ${exchange}" the value is the Ticker property, then " - ", then the
            // Exchange property; other characters, and text before the first placeholder, are
            // dropped.
            var regex = new Regex(@"(\$\{([a-z0-9_]+)\})([A-Za-z0-9_\- ]+)?");
            // Names and compositions are paired by position and any surplus in the longer list is
            // ignored; a repeated field name makes result.Add throw.
            for (int i = 0, count = System.Math.Min(entityInfo.ExtraFieldComposition.Count, entityInfo.ExtraFieldNames.Count); i < count; ++i)
            {
                var fieldName = entityInfo.ExtraFieldNames[i];
                var fieldComposition = entityInfo.ExtraFieldComposition[i];
                builder.Clear();
                var matches = regex.Matches(fieldComposition);
                foreach (Match match in matches)
                {
                    var refName = match.Groups[2].ToString();
                    if (string.IsNullOrWhiteSpace(refName))
                    {
                        continue;
                    }

                    var propName = ConvertFieldNameToPropertyName(refName);
                    if (propName == null)
                    {
                        continue;
                    }

                    // A placeholder with no matching property is skipped together with its
                    // separator text.
                    var propInfo = type.GetProperty(propName);
                    if (propInfo == null)
                    {
                        continue;
                    }

                    // The property must be a string or the cast throws; a null value appends
                    // nothing.
                    var fieldValue = (string)propInfo.GetValue(item, null);
                    var safetyGap = match.Groups[3].ToString();
                    builder.Append(fieldValue);
                    builder.Append(safetyGap);
                }

                result.Add(fieldName, builder.ToString());
            }

            return result;
        }

        public Entity? GetEntity(TypeaheadDataSetItem item)
        {
            if (_configInfo == null)
            {
                return null;
            }

            // The item's category selects the configuration; identity and name come from the
            // configured ID and description fields, and the entity keeps the item's category.
            var entityInfo = _configInfo.GetEntityInfoByName(item.Category);
            if (entityInfo == null)
            {
                return null;
            }

            var type = item.GetType();
            var identityPropName = ConvertFieldNameToPropertyName(entityInfo.IDFieldName);
            if (identityPropName == null)
            {
                return null;
            }

            var identityPropInfo = type.GetProperty(identityPropName);
            if (identityPropInfo == null)
            {
                return null;
            }

            var namePropName = ConvertFieldNameToPropertyName(entityInfo.DescriptionFieldName);
            if (namePropName == null)
            {
                return null;
            }

            var namePropInfo = type.GetProperty(namePropName);
            if (namePropInfo == null)
            {
                return null;
            }

            var identity = (string)identityPropInfo.GetValue(item, null);
            if (string.IsNullOrEmpty(identity))
            {
                return null;
            }

            var name = (string)namePropInfo.GetValue(item, null);
            if (string.IsNullOrEmpty(name))
            {
                return null;
            }

            IDictionary<string, string>? extraFields = null;
            if (entityInfo.ExtraFieldComposition != null && entityInfo.ExtraFieldComposition.Count > 0)
            {
                extraFields = FetchItemExtraFields(entityInfo, item, type);
            }

            return new Entity(identity, name, item.Category, extraFields);
        }
    }
}
