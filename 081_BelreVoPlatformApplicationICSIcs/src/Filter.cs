/*
 * Models a single filter condition made of a category, an operator phrase and a value, which can
 * be either a string or another FilterInfo. The condition converts to three text forms: display
 * text, a filter expression, and a serialized string that Create parses back. The ops table links
 * each operator phrase kept in Operator to the symbol written in all three forms.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Runtime.CompilerServices;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    [Serializable]
    public struct FilterInfo : IEquatable<FilterInfo>
    {
        public string Name { get; set; }

        public string FriendlyName { get; set; }

        public string Type { get; set; }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return this.FriendlyName;
        }

        /// <summary>
        /// Compares all three strings ordinally, and null matches only null.
        /// </summary>
        public bool Equals(FilterInfo other)
        {
            return string.Equals(this.Name, other.Name) &&
                string.Equals(this.FriendlyName, other.FriendlyName) &&
                string.Equals(this.Type, other.Type);
        }

        public override int GetHashCode() => base.GetHashCode();
    }

    [Serializable]
    public class Filter : IEquatable<Filter>
    {
        /// <summary>
        /// The serialized form is Name-|-FriendlyName-|-Type, then a space, the operator symbol,
        /// another space and the value.
        /// </summary>
        const string token = "-|-";
        const string space_token = " ";

        private Filter()
        {
        }

        public Filter(FilterInfo category, string op, object filter)
        {
            this.Category = category;
            this.Operator = op;
            this.Filt = filter;
        }

        public FilterInfo Category { get; set; }
        public string Operator { get; set; }
        public object Filt { get; set; }

        /// <summary>
        /// Example: "price-|-Price-|-number &gt; 10" gives Name "price", FriendlyName "Price", Type
        /// "number", Operator "greater than" and Filt "10". Filt always comes back as a string,
        /// even if it was a FilterInfo when serialized. Returns null if either token or either
        /// space is missing, and First throws if the symbol is not in ops.
        /// </summary>
        public static Filter Create(string serializedString)
        {
            FilterInfo info = new FilterInfo();

            int token_index_first, token_index_second;
            token_index_first = serializedString.IndexOf(token);
            token_index_second = serializedString.IndexOf(token, token_index_first + 1);

            if (token_index_first < 0 || token_index_second < 0)
                return null;

            info.Name = serializedString.Substring(0, token_index_first);
            info.FriendlyName = serializedString.Substring(token_index_first + token.Length,
                token_index_second - token_index_first - token.Length);

            var rest = serializedString.Substring(token_index_second + token.Length);

            // None of the symbols contain a space, so the second space ends the symbol and the
            // value may itself contain spaces.
            var space = rest.IndexOf(space_token);
            var space2 = rest.IndexOf(space_token, space + space_token.Length);

            if (space < 0 || space2 < 0)
                return null;

            info.Type = rest.Substring(0, space);

            return new Filter
            {
                Category = info,
                Operator = ops.First(a => a.Value.Equals(rest.Substring(space + space_token.Length,
                    space2 - space - space_token.Length))).Key,
                Filt = rest.Substring(space2 + space_token.Length)
            };
        }

        /// <summary>
        /// The keys are the phrases stored in Operator and the values are the symbols written out;
        /// ToString, ToFilter and ToSerialize all index by Operator, so it must be one of these
        /// keys.
        /// </summary>
        static Dictionary<string, string> ops = new Dictionary<string, string>()
        {
            {"is not", "!="},
            {"is", "="},
            {"greater than", ">"},
            {"less than", "<"},
            {"greater than or equal", ">="},
            {"less than or equal", "<="},
            {"contains", "contains"},
            {"does not contain", "without"},
            {"starts with", "starts_with"},
            {"ends with", "ends_with"}
        };

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            var ret = this.Category.FriendlyName + " " +
                ops[this.Operator] + " " + (this.Filt is FilterInfo ? ((FilterInfo)this.Filt).FriendlyName : (string)this.Filt);
            return ret;
        }

        /// <summary>
        /// A FilterInfo value contributes its Name. A string that parses as a short date in the
        /// current culture is written as its OLE Automation day number, and any other string is
        /// written unchanged.
        /// </summary>
        public string ToFilter()
        {
            string filter;

            if (this.Filt is FilterInfo)
                filter = ((FilterInfo)this.Filt).Name;
            else
            {
                DateTime date;
                if (DateTime.TryParseExact((string)this.Filt,
                        System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern,
                        System.Globalization.CultureInfo.CurrentCulture,
                        System.Globalization.DateTimeStyles.None,
                        out date))
                {
                    filter = date.ToOADate().ToString();
                }
                else
                    filter = (string)this.Filt;
            }

            return this.Category.Name + " " +
                ops[this.Operator] + " " + filter;
        }

        public string ToSerialize()
        {
            return this.Category.Name + token + this.Category.FriendlyName +
                token + this.Category.Type + space_token +
                ops[this.Operator] + space_token + (this.Filt is FilterInfo ? ((FilterInfo)this.Filt).Name : (string)this.Filt);
        }

        public bool Equals(Filter other)
        {
            if (other == null)
                return false;

            if (object.ReferenceEquals(this, other))
                return true;

            return this.Category.Equals(other.Category) &&
                this.Operator.Equals(other.Operator) &&
                this.Filt.Equals(other.Filt);
        }

        /// <summary>
        /// The multiply-by-31 steps combine the three hashes, and unchecked lets any overflow wrap
        /// around; a null Operator or Filt contributes 0.
        /// </summary>
        public override int GetHashCode()
        {
            unchecked
            {
                int hash = this.Category.GetHashCode();
                hash = hash * 31 + (this.Operator?.GetHashCode() ?? 0);
                hash = hash * 31 + (this.Filt?.GetHashCode() ?? 0);
                return hash;
            }
        }
    }
}
