/*
 * Wraps each currency that CurrencyTools knows into a value object pairing a code (Id) with a
 * display name (Description), for the plot options currency choices. Common yields a fixed short
 * list, and Uncommon lists every other currency sorted by name. The chart's own currency has no
 * code, so it is stored with an empty Id, and FromName and FromId map both ways between it and its
 * name. Equality compares both Id and Description. Uncommon relies on that equality to remove the
 * Common entries.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Class to convert the information about currencies from CurrencyTools to
    /// an easier to consume structure in C#
    /// </summary>
    public class DisplayCurrency : IEquatable<DisplayCurrency>
    {
        /// <summary>
        /// Yields seven entries in a fixed order, with the chart currency first and the local
        /// currency second. New instances are built on every enumeration, so callers must compare
        /// them by value, never by reference.
        /// </summary>
        public static IEnumerable<DisplayCurrency> Common
        {
            get
            {
                yield return DisplayCurrency.FromName(CurrencyTools.CurrNameChartCurrency);
                yield return DisplayCurrency.FromName(CurrencyTools.CurrNameLocal);
                yield return DisplayCurrency.FromName(CurrencyTools.CurrNameEuro);
                yield return DisplayCurrency.FromName(CurrencyTools.CurrNameUSDollar);
                yield return DisplayCurrency.FromName(CurrencyTools.CurrNameBritishPound);
                yield return DisplayCurrency.FromName(CurrencyTools.CurrNameCanadianDollar);
                yield return DisplayCurrency.FromName(CurrencyTools.CurrNameJapaneseYen);
            }
        }

        /// <summary>
        /// Maps every currency name to an instance and drops those equal to a Common entry. The
        /// drop uses Except, which relies on Equals and GetHashCode. The rest is sorted by
        /// Description using the current culture's string comparison.
        /// </summary>
        public static IEnumerable<DisplayCurrency> Uncommon
        {
            get
            {
                return CurrencyTools.GetAllCurrNames()
                                    .Select((n) => FromName(n))
                                    .Except(Common)
                                    .OrderBy((c) => c.Description, StringComparer.CurrentCulture)
                                    ;
            }
        }
    
        /// <summary>
        /// The chart currency is matched by name and gets an empty Id instead of a looked-up code.
        /// Every other name is resolved to its code through CurrencyTools.
        /// </summary>
        private static DisplayCurrency FromName(string name)
        {
            if (name == CurrencyTools.CurrNameChartCurrency)
            {
                return new DisplayCurrency(string.Empty, name);
            }
            else
            {
                return new DisplayCurrency(CurrencyTools.GetCodeFromName(name), name);
            }
        }

        /// <summary>
        /// Inverse of FromName: an empty Id stands for the chart currency and gets its name back.
        /// Any other Id is resolved to a name through CurrencyTools.
        /// </summary>
        public static DisplayCurrency FromId(string id)
        {
            if (id == string.Empty)
            {
                return new DisplayCurrency(id, CurrencyTools.CurrNameChartCurrency);
            }
            else
            {
                return new DisplayCurrency(id, CurrencyTools.GetNameFromCode(id));
            }
        }

        /// <summary>
        /// Builds the instance from the series' stored currency setting, which is read as an Id.
        /// </summary>
        public static DisplayCurrency Current(SeriesProxy series)
        {
            if (null == series) { throw new ArgumentNullException("series"); }
            return FromId(series.SeriesMenuInfo.CurrencySetting);
        }

        public string Id
        {
            get { return _Id; }
        }

        public string Description
        {
            get { return _Description; }
        }

        private DisplayCurrency(string id, string description)
        {
            _Id = id;
            _Description = description;
        }

        /// <summary>
        /// Id is compared with ordinal string equality. Description is compared with the current
        /// culture, so both must match for two instances to be equal.
        /// </summary>
        public bool Equals(DisplayCurrency other)
        {
            if (other == null) return false;
            return this._Id == other._Id
                && string.Equals(this._Description, other._Description, StringComparison.CurrentCulture);
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as DisplayCurrency);
        }

        /// <summary>
        /// Hashes Description with the same culture comparer that Equals uses, so instances that
        /// are equal produce equal hashes.
        /// </summary>
        public override int GetHashCode()
        {
            return this._Id.GetHashCode()
                ^ StringComparer.CurrentCulture.GetHashCode(this._Description);
        }

        public override string ToString() {
          string description = Description;
          Contract.Ensures(description != null, "Contract.Result<string>() != null");
          return description;      
        }

        /// <summary>
        /// object.Equals first handles identical references and nulls, and only then calls the
        /// virtual Equals. Two null operands are therefore equal.
        /// </summary>
        public static bool operator ==(DisplayCurrency lhs, DisplayCurrency rhs)
        {
            return object.Equals(lhs, rhs);
        }

        public static bool operator !=(DisplayCurrency lhs, DisplayCurrency rhs)
        {
            return !object.Equals(lhs, rhs);
        }

        private readonly string _Id;

        private readonly string _Description;
    }
}
