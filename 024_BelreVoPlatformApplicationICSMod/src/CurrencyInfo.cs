/*
 * Wraps a currency name in an immutable value object whose equality, hash and text all come from
 * that one string, with static Default and LocalCurrency instances.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class CurrencyInfo : IEquatable<CurrencyInfo>
    {
        #region Instance Fields

        private readonly string _currency;

        #endregion

        #region ctor

        public string Currency => _currency;

        public CurrencyInfo(string currency)
        {
            // A null name falls back to Default's currency. Default is built from string.Empty and
            // declared before LocalCurrency, so static initialization never reads an unset
            // Default.
            _currency = currency ?? Default.Currency;
        }

        #endregion

        #region Object Overrides

        public static bool operator ==(CurrencyInfo lhs, CurrencyInfo rhs)
        {
            return Equals(lhs, rhs);
        }

        public static bool operator !=(CurrencyInfo lhs, CurrencyInfo rhs)
        {
            return !(lhs == rhs);
        }

        public bool Equals(CurrencyInfo other)
        {
            // This null test goes through operator ==, which calls object.Equals. That checks
            // references and null before calling back, so it does not recurse.
            if (null == other) return false;
            return other.Currency == Currency;
        }

        public override bool Equals(object o)
        {
            return Equals(o as CurrencyInfo);
        }

        public override int GetHashCode()
        {
            return _currency.GetHashCode();
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return _currency;
        }

        #endregion

        #region Static Fields

        public static readonly CurrencyInfo Default = new CurrencyInfo(string.Empty);

        public static readonly CurrencyInfo LocalCurrency = new CurrencyInfo(CurrencyTools.CurrNameLocal);

        #endregion
    }
}
