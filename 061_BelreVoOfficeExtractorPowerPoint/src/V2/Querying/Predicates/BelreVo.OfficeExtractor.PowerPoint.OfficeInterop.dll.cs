namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates
{
    using System.Collections.Generic;
    using System.Linq;
    using Newtonsoft.Json;

    /// <summary>
    /// Query comparisons for <see cref="bool"/> values.
    /// </summary>
    /// <remarks>
    /// Not all query operations are applicable to every value type. It's best practice to only include
    /// operations that makes sense for the data:
    ///
    /// <list type="bullet">
    /// <item>
    ///     <term><see cref="double"/>, <see cref="float"/>, and <see cref="int"/></term>
    ///     <description>
    ///     <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>, <see cref="Gte"/>,
    ///     <see cref="Lt"/>, <see cref="Lte"/>
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="bool"/></term>
    ///     <description><see cref="Eq"/> and <see cref="Neq"/></description>
    /// </item>
    /// <item>
    ///     <term><see cref="string"/></term>
    ///     <description>
    ///     All operations - though more obscure operations such as <see cref="Regex"/> and
    ///     <see cref="IRegex"/> should be used sparingly.
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="System.DateTime"/></term>
    ///     <description>
    ///     <see cref="Eq"/>, <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>
    ///     <see cref="Gte"/>, <see cref="Lt"/>, and <see cref="Lte"/>.
    ///     </description>
    /// </item>
    /// </list>
    /// </remarks>
    public class BoolPredicate
    {
        /// <summary>
        /// When supplied, consider value a match if equal to this.
        /// </summary>
        [JsonProperty("$eq")]
        public bool? Eq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is not equal to this.
        /// </summary>
        [JsonProperty("$neq")]
        public bool? Neq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if in this list of values.
        /// </summary>
        [JsonProperty("$in")]
        public IList<bool> In { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if not included in this list of values.
        /// </summary>
        [JsonProperty("$nin")]
        public IList<bool> Nin { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if the value is a <c>null</c> reference.
        /// </summary>
        [JsonProperty("$isNull")]
        public bool? IsNull { get; set; }

        /// <summary>
        /// Evaluate the set predicates against a value.
        /// </summary>
        /// <param name="value">The value to run through the predicates.</param>
        /// <returns>If matching, <c>true</c>, otherwise <c>false</c>.</returns>
        public bool Matches(bool? value)
        {
            // Null handling runs first because every later check reads value.Value. When IsNull is
            // set, a value whose null state disagrees with it fails at once. IsNull = true with a
            // null value matches outright and skips the other checks. IsNull = false with a value
            // present falls through to them.
            if (this.IsNull.HasValue)
            {
                // The comparison flags a mismatch. IsNull = true with a value present, or IsNull =
                // false with null, gives true == true or false == false, so the method rejects.
                if (this.IsNull.Value == value.HasValue)
                {
                    return false;
                }

                // Only a null value reaches this branch with IsNull = true. No other comparison
                // can apply to null, so it is a match.
                if (this.IsNull.Value)
                {
                    return true;
                }
            }
            else if (!value.HasValue)
            {
                return false;
            }

            // Each supplied predicate must hold, so they combine as AND. Any one failing returns
            // false, and an entirely empty predicate matches every non-null value.
            if (this.Eq.HasValue && value.Value != this.Eq.Value)
            {
                return false;
            }

            if (this.Neq.HasValue && value.Value == this.Neq.Value)
            {
                return false;
            }

            // An empty In list matches nothing, because Contains is always false. A null In list
            // is skipped.
            if (this.In != null && !this.In.Contains(value.Value))
            {
                return false;
            }

            // An empty Nin list excludes nothing, while a null Nin list is skipped.
            if (this.Nin != null && this.Nin.Contains(value.Value))
            {
                return false;
            }

            // Reached only when every supplied predicate passed.
            return true;
        }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates
{
    using System;
    using System.Linq;
    using System.Text.RegularExpressions;

    /// <summary>
    /// Wraps a StringPredicate so that its two patterns are parsed and compiled once, instead of on
    /// every call to Matches.
    /// </summary>
    public sealed class CompiledStringPredicate
    {
        /// <summary>
        /// Kept for the plain comparisons, which read the live properties. Changing them on the
        /// source after construction changes results, but changing Regex or IRegex does not.
        /// </summary>
        private readonly StringPredicate _source;

        private readonly Regex _regex;

        private readonly Regex _iregex;

        /// <summary>
        /// An invalid pattern in Regex or IRegex makes the Regex constructor throw here, so a bad
        /// rule fails when it is compiled, not when it is first matched.
        /// </summary>
        public CompiledStringPredicate(StringPredicate source)
        {
            this._source = source;
            // Compiled trades slower construction for faster matching. CultureInvariant keeps
            // case-insensitive matching from varying with the current thread culture.
            const RegexOptions opts = RegexOptions.Compiled | RegexOptions.CultureInvariant;

            if (source.Regex != null)
            {
                // The 100 ms limit is the per-match timeout. If a match runs longer, IsMatch
                // throws RegexMatchTimeoutException, and that exception leaves Matches uncaught.
                this._regex = new Regex(source.Regex, opts, TimeSpan.FromMilliseconds(100));
            }

            // IRegex gets its own instance with IgnoreCase, so a rule can hold both a
            // case-sensitive and a case-insensitive pattern, and both must match.
            if (source.IRegex != null)
            {
                this._iregex = new Regex(source.IRegex, opts | RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(100));
            }
        }

        /// <summary>
        /// Every supplied member must hold, as an AND. The cheaper ordinal checks run before the
        /// two regular expressions, so a failing value returns before any pattern is run.
        /// </summary>
        public bool Matches(string value)
        {
            // Null handling comes first because the later checks call IndexOf and IsMatch on
            // value, which would throw on null.
            if (this._source.IsNull.HasValue)
            {
                // IsNull disagreeing with the value's null state rejects. IsNull = true with null
                // matches, and IsNull = false with a non-null string continues.
                if (this._source.IsNull.Value == (value != null))
                {
                    return false;
                }

                if (this._source.IsNull.Value)
                {
                    return true;
                }
            }
            else if (value == null)
            {
                return false;
            }

            // Ordinal compares UTF-16 code units, so the comparison is case-sensitive and does not
            // depend on culture. For example, "Title" does not equal "title".
            if (this._source.Eq != null && !string.Equals(value, this._source.Eq, StringComparison.Ordinal))
            {
                return false;
            }

            // Ordinal ignore-case folds case without culture rules. Eq and IEq may both be set,
            // and both must hold.
            if (this._source.IEq != null && !string.Equals(value, this._source.IEq, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            if (this._source.Neq != null && string.Equals(value, this._source.Neq, StringComparison.Ordinal))
            {
                return false;
            }

            // Membership uses the same ordinal comparer as Eq, so "A" is not found in ["a"]. An
            // empty In list rejects every value.
            if (this._source.In != null && !this._source.In.Contains(value, StringComparer.Ordinal))
            {
                return false;
            }

            // An empty Nin list rejects nothing. Membership is ordinal, so a value differing only
            // in case is not excluded.
            if (this._source.Nin != null && this._source.Nin.Contains(value, StringComparer.Ordinal))
            {
                return false;
            }

            // An empty Contains string matches any non-null value, because IndexOf of an empty
            // string returns 0.
            if (this._source.Contains != null && value.IndexOf(this._source.Contains, StringComparison.Ordinal) < 0)
            {
                return false;
            }

            // Case-insensitive substring test. For example, "Q3 Report" passes with IContains
            // "report".
            if (this._source.IContains != null && value.IndexOf(this._source.IContains, StringComparison.OrdinalIgnoreCase) < 0)
            {
                return false;
            }

            // Only set when the source Regex was non-null at construction. IsMatch finds the
            // pattern anywhere in the value unless the pattern itself is anchored.
            if (this._regex != null && !this._regex.IsMatch(value))
            {
                return false;
            }

            // Runs last, after the case-sensitive pattern, so a value must satisfy both when both
            // are given.
            if (this._iregex != null && !this._iregex.IsMatch(value))
            {
                return false;
            }

            return true;
        }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Newtonsoft.Json;

    /// <summary>
    /// Query comparisons for <see cref="DateTime"/> values.
    /// </summary>
    /// <remarks>
    /// Not all query operations are applicable to every value type. It's best practice to only include
    /// operations that makes sense for the data:
    ///
    /// <list type="bullet">
    /// <item>
    ///     <term><see cref="double"/>, <see cref="float"/>, and <see cref="int"/></term>
    ///     <description>
    ///     <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>, <see cref="Gte"/>,
    ///     <see cref="Lt"/>, <see cref="Lte"/>
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="bool"/></term>
    ///     <description><see cref="Eq"/> and <see cref="Neq"/></description>
    /// </item>
    /// <item>
    ///     <term><see cref="string"/></term>
    ///     <description>
    ///     All operations - though more obscure operations such as <see cref="Regex"/> and
    ///     <see cref="IRegex"/> should be used sparingly.
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="System.DateTime"/></term>
    ///     <description>
    ///     <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>
    ///     <see cref="Gte"/>, <see cref="Lt"/>, and <see cref="Lte"/>.
    ///     </description>
    /// </item>
    /// </list>
    /// </remarks>
    public class DateTimePredicate
    {
        /// <summary>
        /// When supplied, consider value a match if equal to this.
        /// </summary>
        [JsonProperty("$eq")]
        public DateTime? Eq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is not equal to this.
        /// </summary>
        [JsonProperty("$neq")]
        public DateTime? Neq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if in this list of values.
        /// </summary>
        [JsonProperty("$in")]
        public IList<DateTime> In { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if not included in this list of values.
        /// </summary>
        [JsonProperty("$nin")]
        public IList<DateTime> Nin { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is greater than this.
        /// </summary>
        [JsonProperty("$gt")]
        public DateTime? Gt { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is greater than or equal to this.
        /// </summary>
        [JsonProperty("$gte")]
        public DateTime? Gte { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is less than this.
        /// </summary>
        [JsonProperty("$lt")]
        public DateTime? Lt { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is less than or equal to this.
        /// </summary>
        [JsonProperty("$lte")]
        public DateTime? Lte { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if the value is a <c>null</c> reference.
        /// </summary>
        [JsonProperty("$isNull")]
        public bool? IsNull { get; set; }

        /// <summary>
        /// Evaluate the set predicates against a value.
        /// </summary>
        /// <param name="value">The value to run through the predicates.</param>
        /// <returns>If matching, <c>true</c>, otherwise <c>false</c>.</returns>
        public bool Matches(DateTime? value)
        {
            // Null handling comes first because the checks below read value.Value.
            if (this.IsNull.HasValue)
            {
                // A mismatch between the requested null state and the actual one rejects. For
                // example, IsNull = false with a null value gives false == false.
                if (this.IsNull.Value == value.HasValue)
                {
                    return false;
                }

                if (this.IsNull.Value)
                {
                    return true;
                }
            }
            else if (!value.HasValue)
            {
                return false;
            }

            DateTime val = value.Value;

            // DateTime equality compares ticks only and ignores Kind. A local and a UTC value with
            // the same clock reading are equal, and two values naming the same instant in
            // different Kinds are not.
            if (this.Eq.HasValue && val != this.Eq.Value)
            {
                return false;
            }

            if (this.Neq.HasValue && val == this.Neq.Value)
            {
                return false;
            }

            // An empty In list rejects every value, because All over an empty sequence is true.
            if (this.In != null && this.In.All(x => val != x))
            {
                return false;
            }

            // An empty Nin list never rejects, because Any over an empty sequence is false.
            if (this.Nin != null && this.Nin.Any(x => val == x))
            {
                return false;
            }

            // The bounds are independent and all must hold. Gt 1 Jan with Lt 1 Feb accepts only
            // dates strictly between them, and Gt later than Lt accepts nothing.
            if (this.Gt.HasValue && val <= this.Gt.Value)
            {
                return false;
            }

            if (this.Gte.HasValue && val < this.Gte.Value)
            {
                return false;
            }

            if (this.Lt.HasValue && val >= this.Lt.Value)
            {
                return false;
            }

            // Folding the last bound into the return means an unset Lte passes every value that
            // got this far.
            return !this.Lte.HasValue || val <= this.Lte.Value;
        }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates
{
    using System.Collections.Generic;
    using System.Linq;
    using Newtonsoft.Json;

    /// <summary>A set of query comparisons against a <see cref="double"/>.</summary>
    /// <remarks>
    /// Not all query operations are applicable to every value type. It's best practice to only include
    /// operations that makes sense for the data:
    ///
    /// <list type="bullet">
    /// <item>
    ///     <term><see cref="double"/>, <see cref="float"/>, and <see cref="int"/></term>
    ///     <description>
    ///     <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>,
    ///     <see cref="Gte"/>, <see cref="Lt"/>, <see cref="Lte"/>
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="bool"/></term>
    ///     <description><see cref="Eq"/> and <see cref="Neq"/></description>
    /// </item>
    /// <item>
    ///     <term><see cref="string"/></term>
    ///     <description>
    ///     All operations - though more obscure operations such as <see cref="Regex"/> and
    ///     <see cref="IRegex"/> should be used sparingly.
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="System.DateTime"/></term>
    ///     <description>
    ///     <see cref="Eq"/>, <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>
    ///     <see cref="Gte"/>, <see cref="Lt"/>, and <see cref="Lte"/>.
    ///     </description>
    /// </item>
    /// </list>
    /// </remarks>
    public class DoublePredicate
    {
        /// <summary>
        /// When supplied, consider value a match if equal to this.
        /// </summary>
        [JsonProperty("$eq")]
        public double? Eq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is not equal to this.
        /// </summary>
        [JsonProperty("$neq")]
        public double? Neq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if in this list of values.
        /// </summary>
        [JsonProperty("$in")]
        public IList<double> In { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if not included in this list of values.
        /// </summary>
        [JsonProperty("$nin")]
        public IList<double> Nin { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is greater than this.
        /// </summary>
        [JsonProperty("$gt")]
        public double? Gt { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is greater than or equal to this.
        /// </summary>
        [JsonProperty("$gte")]
        public double? Gte { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is less than this.
        /// </summary>
        [JsonProperty("$lt")]
        public double? Lt { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is less than or equal to this.
        /// </summary>
        [JsonProperty("$lte")]
        public double? Lte { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if the value is a <c>null</c> reference.
        /// </summary>
        [JsonProperty("$isNull")]
        public bool? IsNull { get; set; }

        /// <summary>
        /// Evaluate the set predicates against a value.
        /// </summary>
        /// <param name="value">The value to run through the predicates.</param>
        /// <returns>If matching, <c>true</c>, otherwise <c>false</c>.</returns>
        public bool Matches(double? value)
        {
            // Null handling comes first because the comparisons below read value.Value.
            if (this.IsNull.HasValue)
            {
                // IsNull rejects a value whose null state disagrees with it. IsNull = true with
                // null matches without further checks.
                if (this.IsNull.Value == value.HasValue)
                {
                    return false;
                }

                if (this.IsNull.Value)
                {
                    return true;
                }
            }
            else if (!value.HasValue)
            {
                return false;
            }

            // Eq uses exact floating-point equality, so 0.1 + 0.2 does not equal 0.3. Gte and Lte
            // give a tolerance band where one is needed.
            if (this.Eq.HasValue && value.Value != this.Eq.Value)
            {
                return false;
            }

            if (this.Neq.HasValue && value.Value == this.Neq.Value)
            {
                return false;
            }

            // Membership uses double equality, so it is exact as well. An empty In list rejects
            // every value.
            if (this.In != null && !this.In.Contains(value.Value))
            {
                return false;
            }

            if (this.Nin != null && this.Nin.Contains(value.Value))
            {
                return false;
            }

            // All supplied bounds must hold. For example, Gt 1 with Lte 5 accepts 1.5 and 5, and
            // rejects 1 and 5.01.
            if (this.Gt.HasValue && value.Value <= this.Gt.Value)
            {
                return false;
            }

            if (this.Gte.HasValue && value.Value < this.Gte.Value)
            {
                return false;
            }

            if (this.Lt.HasValue && value.Value >= this.Lt.Value)
            {
                return false;
            }

            // An unset Lte passes every value that reached this point.
            return !this.Lte.HasValue || value.Value <= this.Lte.Value;
        }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    /// <summary>
    /// Query comparisons for <see cref="float"/> values.
    /// </summary>
    /// <remarks>
    /// Not all query operations are applicable to every value type. It's best practice to only include
    /// operations that makes sense for the data:
    ///
    /// <list type="bullet">
    /// <item>
    ///     <term><see cref="double"/>, <see cref="float"/>, and <see cref="int"/></term>
    ///     <description>
    ///     <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>, <see cref="Gte"/>,
    ///     <see cref="Lt"/>, <see cref="Lte"/>
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="bool"/></term>
    ///     <description><see cref="Eq"/> and <see cref="Neq"/></description>
    /// </item>
    /// <item>
    ///     <term><see cref="string"/></term>
    ///     <description>
    ///     All operations - though more obscure operations such as <see cref="Regex"/> and
    ///     <see cref="IRegex"/> should be used sparingly.
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="System.DateTime"/></term>
    ///     <description>
    ///     <see cref="Eq"/>, <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>
    ///     <see cref="Gte"/>, <see cref="Lt"/>, and <see cref="Lte"/>.
    ///     </description>
    /// </item>
    /// </list>
    /// </remarks>
    public class FloatPredicate
    {
        /// <summary>
        /// When supplied, consider value a match if equal to this.
        /// </summary>
        [JsonProperty("$eq")]
        public float? Eq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is not equal to this.
        /// </summary>
        [JsonProperty("$neq")]
        public float? Neq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if in this list of values.
        /// </summary>
        [JsonProperty("$in")]
        public IList<float> In { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if not included in this list of values.
        /// </summary>
        [JsonProperty("$nin")]
        public IList<float> Nin { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is greater than this.
        /// </summary>
        [JsonProperty("$gt")]
        public float? Gt { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is greater than or equal to this.
        /// </summary>
        [JsonProperty("$gte")]
        public float? Gte { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is less than this.
        /// </summary>
        [JsonProperty("$lt")]
        public float? Lt { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is less than or equal to this.
        /// </summary>
        [JsonProperty("$lte")]
        public float? Lte { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if the value is a <c>null</c> reference.
        /// </summary>
        [JsonProperty("$isNull")]
        public bool? IsNull { get; set; }

        /// <summary>
        /// Evaluate the set predicates against a value.
        /// </summary>
        /// <param name="value">The value to run through the predicates.</param>
        /// <returns>If matching, <c>true</c>, otherwise <c>false</c>.</returns>
        public bool Matches(float? value)
        {
            // Null handling comes first because the comparisons below read value.Value.
            if (this.IsNull.HasValue)
            {
                // IsNull rejects a value whose null state disagrees with it. IsNull = true with
                // null matches without further checks.
                if (this.IsNull.Value == value.HasValue)
                {
                    return false;
                }

                if (this.IsNull.Value)
                {
                    return true;
                }
            }
            else if (!value.HasValue)
            {
                return false;
            }

            // Float equality is exact, and rule values are stored as float, so a decimal that
            // float cannot represent exactly is rounded before the comparison.
            if (this.Eq.HasValue && value.Value != this.Eq.Value)
            {
                return false;
            }

            if (this.Neq.HasValue && value.Value == this.Neq.Value)
            {
                return false;
            }

            // An empty In list rejects every value, while an empty Nin list has no effect.
            if (this.In != null && !this.In.Contains(value.Value))
            {
                return false;
            }

            if (this.Nin != null && this.Nin.Contains(value.Value))
            {
                return false;
            }

            // All supplied bounds must hold. For example, Gte 10 with Lt 20 accepts 10 and rejects
            // 20.
            if (this.Gt.HasValue && value.Value <= this.Gt.Value)
            {
                return false;
            }

            if (this.Gte.HasValue && value.Value < this.Gte.Value)
            {
                return false;
            }

            if (this.Lt.HasValue && value.Value >= this.Lt.Value)
            {
                return false;
            }

            // An unset Lte passes every value that reached this point.
            return !this.Lte.HasValue || value.Value <= this.Lte.Value;
        }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    /// <summary>
    /// Query comparisons for <see cref="int"/> values.
    /// </summary>
    /// <remarks>
    /// Not all query operations are applicable to every value type. It's best practice to only include
    /// operations that makes sense for the data:
    ///
    /// <list type="bullet">
    /// <item>
    ///     <term><see cref="double"/>, <see cref="float"/>, and <see cref="int"/></term>
    ///     <description>
    ///     <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>, <see cref="Gte"/>,
    ///     <see cref="Lt"/>, <see cref="Lte"/>
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="bool"/></term>
    ///     <description><see cref="Eq"/> and <see cref="Neq"/></description>
    /// </item>
    /// <item>
    ///     <term><see cref="string"/></term>
    ///     <description>
    ///     All operations - though more obscure operations such as <see cref="Regex"/> and
    ///     <see cref="IRegex"/> should be used sparingly.
    ///     </description>
    /// </item>
    /// <item>
    ///     <term><see cref="System.DateTime"/></term>
    ///     <description>
    ///     <see cref="Eq"/>, <see cref="Neq"/>, <see cref="In"/>, <see cref="Nin"/>, <see cref="Gt"/>
    ///     <see cref="Gte"/>, <see cref="Lt"/>, and <see cref="Lte"/>.
    ///     </description>
    /// </item>
    /// </list>
    /// </remarks>
    public class IntPredicate
    {
        /// <summary>
        /// When supplied, consider value a match if equal to this.
        /// </summary>
        [JsonProperty("$eq")]
        public int? Eq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is not equal to this.
        /// </summary>
        [JsonProperty("$neq")]
        public int? Neq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if in this list of values.
        /// </summary>
        [JsonProperty("$in")]
        public IList<int> In { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if not included in this list of values.
        /// </summary>
        [JsonProperty("$nin")]
        public IList<int> Nin { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is greater than this.
        /// </summary>
        [JsonProperty("$gt")]
        public int? Gt { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is greater than or equal to this.
        /// </summary>
        [JsonProperty("$gte")]
        public int? Gte { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is less than this.
        /// </summary>
        [JsonProperty("$lt")]
        public int? Lt { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is less than or equal to this.
        /// </summary>
        [JsonProperty("$lte")]
        public int? Lte { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if the value is a <c>null</c> reference.
        /// </summary>
        [JsonProperty("$isNull")]
        public bool? IsNull { get; set; }

        /// <summary>
        /// Evaluate the set predicates against a value.
        /// </summary>
        /// <param name="value">The value to run through the predicates.</param>
        /// <returns>If matching, <c>true</c>, otherwise <c>false</c>.</returns>
        public bool Matches(int? value)
        {
            // Null handling comes first because the comparisons below read value.Value.
            if (this.IsNull.HasValue)
            {
                // IsNull rejects a value whose null state disagrees with it. IsNull = true with
                // null matches without further checks.
                if (this.IsNull.Value == value.HasValue)
                {
                    return false;
                }

                if (this.IsNull.Value)
                {
                    return true;
                }
            }
            else if (!value.HasValue)
            {
                return false;
            }

            if (this.Eq.HasValue && value.Value != this.Eq.Value)
            {
                return false;
            }

            if (this.Neq.HasValue && value.Value == this.Neq.Value)
            {
                return false;
            }

            // An empty In list rejects every value, while an empty Nin list has no effect.
            if (this.In != null && !this.In.Contains(value.Value))
            {
                return false;
            }

            if (this.Nin != null && this.Nin.Contains(value.Value))
            {
                return false;
            }

            // All supplied bounds must hold. For example, Gt 2 with Lte 4 accepts 3 and 4. Gt 4
            // with Lt 5 accepts no integer at all.
            if (this.Gt.HasValue && value.Value <= this.Gt.Value)
            {
                return false;
            }

            if (this.Gte.HasValue && value.Value < this.Gte.Value)
            {
                return false;
            }

            if (this.Lt.HasValue && value.Value >= this.Lt.Value)
            {
                return false;
            }

            // An unset Lte passes every value that reached this point.
            return !this.Lte.HasValue || value.Value <= this.Lte.Value;
        }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    /// <summary>
    /// Query comparisons for <see cref="string"/> values.
    /// </summary>
    /// <remarks>
    /// All operations are applicable to <see cref="string"/>, though more obscure operations such as
    /// <see cref="Regex"/> and <see cref="IRegex"/> should be used sparingly.
    /// </remarks>
    public class StringPredicate
    {
        /// <summary>
        /// When supplied, consider value a match if equal to this.
        /// </summary>
        [JsonProperty("$eq")]
        public string Eq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if equal to this in a case-insensitive comparison.
        /// </summary>
        [JsonProperty("$ieq")]
        public string IEq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it is not equal to this.
        /// </summary>
        [JsonProperty("$neq")]
        public string Neq { get; set; }

        /// <summary>
        /// When supplied, consider value a match if in this list of values.
        /// </summary>
        [JsonProperty("$in")]
        public IList<string> In { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if not included in this list of values.
        /// </summary>
        [JsonProperty("$nin")]
        public IList<string> Nin { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it contains this substring.
        /// </summary>
        [JsonProperty("$contains")]
        public string Contains { get; set; }

        /// <summary>
        /// When supplied, consider value a match if it contains this substring in a case-insensitive comparison.
        /// </summary>
        [JsonProperty("$icontains")]
        public string IContains { get; set; }

        /// <summary>
        /// When supplied, consider value a match if this regular expression matches.
        /// </summary>
        /// <remarks>
        /// This is an expensive operation compared to other operations and a timeout (100 ms) is applied
        /// to prevent dead lock conditions from a bad regular expression.
        /// </remarks>
        [JsonProperty("$regex")]
        public string Regex { get; set; }

        /// <summary>
        /// When supplied, consider value a match if this regular expression matches in a
        /// case-insensitive comparison.
        /// </summary>
        /// <remarks>
        /// This is an expensive operation compared to other operations and a timeout (100 ms) is applied
        /// to prevent dead lock conditions from a bad regular expression.
        /// </remarks>
        [JsonProperty("$iregex")]
        public string IRegex { get; set; }

        /// <summary>
        /// When supplied, consider the value a match if the value is a <c>null</c> reference.
        /// </summary>
        [JsonProperty("$isNull")]
        public bool? IsNull { get; set; }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System.Diagnostics.CodeAnalysis;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
    using Microsoft.Office.Interop.PowerPoint;
    using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

    /// <summary>
    /// Interoperability definition for <see cref="Design"/>.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(schemaType: typeof(Schema.Design), queryType: typeof(DesignsQuery))]
    public static class DesignDefinition
    {
        /// <summary>
        /// Gets the name of the design.
        /// </summary>
        /// <param name="d">The source design.</param>
        /// <returns>The <see cref="Design.Name"/> property.</returns>
        public static string Name(Design d)
        {
            return d.Name;
        }

        /// <summary>
        /// Gets the slide master of the design.
        /// </summary>
        /// <param name="d">The source design.</param>
        /// <returns>The <see cref="Design.SlideMaster"/> property.</returns>
        [InteropNavigation(typeof(MasterDefinition))]
        public static Master SlideMaster(Design d)
        {
            return d.SlideMaster;
        }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
    using Microsoft.Office.Interop.PowerPoint;
    using MsoTriState = Microsoft.Office.Core.MsoTriState;
    using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

    /// <summary>
    /// Interoperability definition for <see cref="CustomLayout"/>.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(schemaType: typeof(Schema.CustomLayout), queryType: typeof(CustomLayoutsQuery))]
    public static class CustomLayoutDefinition
    {
        /// <summary>
        /// Gets the master the source custom layout belongs to.
        /// </summary>
        [InteropContext(ReferenceType = typeof(MasterDefinition))]
        public static object ParentMaster { get; }

        /// <summary>
        /// Gets the name associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The <see cref="CustomLayout.Name"/> property.</returns>
        public static string Name(CustomLayout cl)
        {
            return cl.Name;
        }

        /// <summary>
        /// Gets the height associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The <see cref="CustomLayout.Height"/> property.</returns>
        public static float? Height(CustomLayout cl)
        {
            return cl.Height;
        }

        /// <summary>
        /// Gets the width associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The <see cref="CustomLayout.Width"/> property.</returns>
        public static float? Width(CustomLayout cl)
        {
            return cl.Width;
        }

        /// <summary>
        /// Gets the matching name associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The <see cref="CustomLayout.MatchingName"/> property.</returns>
        public static string MatchingName(CustomLayout cl)
        {
            return cl.MatchingName;
        }

        /// <summary>
        /// Gets the preserved associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The <see cref="CustomLayout.Preserved"/> property.</returns>
        public static bool? Preserved(CustomLayout cl)
        {
            // Only msoTrue maps to true. Every other tri-state value, mixed included, becomes
            // false, so this never returns null despite the nullable type.
            return cl.Preserved == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets the display master shapes associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The <see cref="CustomLayout.DisplayMasterShapes"/> property.</returns>
        public static bool? DisplayMasterShapes(CustomLayout cl)
        {
            // Same mapping as Preserved: any state other than msoTrue reads as false.
            return cl.DisplayMasterShapes == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets the follow master background associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The <see cref="CustomLayout.FollowMasterBackground"/> property.</returns>
        public static bool? FollowMasterBackground(CustomLayout cl)
        {
            // Same mapping: any state other than msoTrue reads as false.
            return cl.FollowMasterBackground == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets the background fill format associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The fill of the <see cref="CustomLayout.Background"/> property.</returns>
        [InteropNavigation(typeof(FillFormatDefinition))]
        public static FillFormat Background(CustomLayout cl)
        {
            // Returns the Fill of the background shape range, not the range itself, to match the
            // FillFormatDefinition navigation.
            return cl.Background.Fill;
        }

        /// <summary>
        /// Gets the header and footers associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The <see cref="CustomLayout.HeadersFooters"/> property.</returns>
        [InteropNavigation(typeof(HeadersFootersDefinition))]
        public static HeadersFooters HeadersFooters(CustomLayout cl)
        {
            return cl.HeadersFooters;
        }

        /// <summary>
        /// Gets the shapes associated with the custom layout.
        /// </summary>
        /// <param name="cl">The source custom layout.</param>
        /// <returns>The list of shapes assocated with the custom layout.</returns>
        [InteropCollection(typeof(ShapeDefinition), PassContext = new[] { "ParentMaster" }, PassSelf = "parentCustomLayout")]
        public static IEnumerable<Shape> Shapes(CustomLayout cl)
        {
            // The getter runs lazily, on first enumeration. If SafeAccessor reports failure, the
            // sequence is empty instead of throwing.
            if (SafeAccessor.TryGet(() => cl.Shapes, out var shapes))
            {
                foreach (Shape s in shapes)
                {
                    // Null entries are skipped, so consumers only ever see non-null shapes.
                    if (s != null)
                    {
                        yield return s;
                    }
                }
            }
        }
    }
}
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
    using Microsoft.Office.Interop.PowerPoint;
    using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
    using ThemeColorScheme = Microsoft.Office.Core.ThemeColorScheme;
    using ThemeFontScheme = Microsoft.Office.Core.ThemeFontScheme;

    /// <summary>
    /// Interoperability definition for <see cref="Master"/>.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(schemaType: typeof(Schema.Master), queryType: typeof(MasterQuery))]
    public static class MasterDefinition
    {
        /// <summary>
        /// Gets the name associated with the master.
        /// </summary>
        /// <param name="m">The source master.</param>
        /// <returns>The <see cref="Master.Name"/> property.</returns>
        public static string Name(Master m)
        {
            return m.Name;
        }

        /// <summary>
        /// Gets the shapes associated with the master.
        /// </summary>
        /// <param name="m">The source master.</param>
        /// <returns>The list of shapes assocated with the master.</returns>
        [InteropCollection(typeof(ShapeDefinition), PassSelf = "parentMaster")]
        public static IEnumerable<Shape> Shapes(Master m)
        {
            // Runs on first enumeration. A failed read yields an empty sequence instead of an
            // exception.
            if (SafeAccessor.TryGet(() => m.Shapes, out var shapes))
            {
                foreach (Shape s in shapes)
                {
                    // Null entries are skipped, so consumers only ever see non-null shapes.
                    if (s != null)
                    {
                        yield return s;
                    }
                }
            }
        }

        /// <summary>
        /// Gets the custom layouts associated with the master.
        /// </summary>
        /// <param name="m">The source master.</param>
        /// <returns>The list of custom layouts assocated with the master.</returns>
        [InteropCollection(typeof(CustomLayoutDefinition), PassSelf = "parentMaster")]
        public static IEnumerable<CustomLayout> CustomLayouts(Master m)
        {
            // A failed read of CustomLayouts yields no layouts rather than throwing.
            if (SafeAccessor.TryGet(() => m.CustomLayouts, out var customLayouts))
            {
                foreach (CustomLayout cl in customLayouts)
                {
                    // Null layouts are skipped, so no null reaches the layout definitions.
                    if (cl != null)
                    {
                        yield return cl;
                    }
                }
            }
        }

        /// <summary>
        /// Gets the text styles associated with the master.
        /// </summary>
        /// <param name="m">The source master.</param>
        /// <returns>The <see cref="Master.TextStyles"/> property.</returns>
        [InteropNavigation(typeof(TextStylesDefinition))]
        public static TextStyles TextStyles(Master m)
        {
            return m.TextStyles;
        }

        /// <summary>
        /// Gets the theme font scheme associated with the master.
        /// </summary>
        /// <param name="m">The source master.</param>
        /// <returns>The font scheme of the <see cref="Master.Theme"/> property.</returns>
        [InteropNavigation(typeof(FontSchemeDefinition))]
        public static ThemeFontScheme FontScheme(Master m)
        {
            // Reads through Theme without a guarded accessor, so a failure reading Theme
            // propagates to the caller.
            return m.Theme.ThemeFontScheme;
        }

        /// <summary>
        /// Gets the theme color scheme associated with the master.
        /// </summary>
        /// <param name="m">The source master.</param>
        /// <returns>The color scheme of the <see cref="Master.Theme"/> property.</returns>
        [InteropNavigation(typeof(ColorSchemeDefinition))]
        public static ThemeColorScheme ColorScheme(Master m)
        {
            // Also reads through Theme without a guarded accessor, so a failure there propagates.
            return m.Theme.ThemeColorScheme;
        }
    }
}
