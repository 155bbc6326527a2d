/*
 * Immutable set of technical parameter names whose equality ignores order and duplicates. The
 * constructor copies the names into a HashSet and puts the hash code behind a Lazy. On the first
 * GetHashCode call, the Lazy runs an FnvMessageDigest over the UTF-8 bytes of the sorted names,
 * and later calls reuse that value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.Utilities;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    public class TechnicalParametersDefinition
    {
        private System.Lazy<int> _hashCode;
        /// <summary>
        /// Uses the default string comparer, so names are case-sensitive: "RSI" and "rsi" are two
        /// entries.
        /// </summary>
        private readonly HashSet<string> _technicalParameters;

        public IEnumerable<String> TechnicalParameters
        {
            get { return _technicalParameters; }
        }

        private static TechnicalParametersDefinition _empty = new TechnicalParametersDefinition();

        public static TechnicalParametersDefinition Empty
        {
            get { return _empty; }
        }

        public TechnicalParametersDefinition() :
            this(Enumerable.Empty<String>())
        {}

        public TechnicalParametersDefinition(IEnumerable<String> technicalParameters)
        {
            _technicalParameters = new HashSet<String>(technicalParameters);
            // The Lazy is created after the set is filled. Its default thread-safe mode runs
            // GetHashCodeInternal only once, even when calls race.
            _hashCode = new Lazy<int>(GetHashCodeInternal);
        }

        /// <summary>
        /// Null keeps the current names; either way the names are copied into a new set.
        /// </summary>
        public TechnicalParametersDefinition With(IEnumerable<String> technicalParameters = null)
        {
            return new TechnicalParametersDefinition(technicalParameters ?? TechnicalParameters);
        }

        private int GetHashCodeInternal()
        {
            var fnvAlgorithm = new FnvMessageDigest();
            // HashSet enumeration order is not fixed, so items are sorted ordinally to give
            // equal sets the same hash.
            foreach (var item in _technicalParameters.OrderBy(p => p, StringComparer.Ordinal))
            {
                fnvAlgorithm.Update(System.Text.Encoding.UTF8.GetBytes(item));
            }
            fnvAlgorithm.DoFinal();

            // Reads the first four bytes of the digest as an int, in the platform's byte order.
            return BitConverter.ToInt32(fnvAlgorithm.Get32BitHash(), 0);
        }

        public override int GetHashCode()
        {
            return _hashCode.Value;
        }

        /// <summary>
        /// A HashSet has no duplicates, so with equal counts, finding every item of this set in the
        /// other proves the sets equal. For example, {a,b} against {b,a} passes, while {a,b}
        /// against {a,c} fails on b.
        /// </summary>
        protected bool Equals(TechnicalParametersDefinition other)
        {
            if (_technicalParameters.Count != other._technicalParameters.Count)
            {
                return false;
            }

            foreach (var item in _technicalParameters)
            {
                if (!other._technicalParameters.Contains(item))
                {
                    return false;
                }
            }

            return true;
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // Requires an exact type match, so a subclass instance never equals a base instance,
            // even with the same names.
            if (obj.GetType() != this.GetType())
            {
                return false;
            }

            return Equals((TechnicalParametersDefinition) obj);
        }

        public static bool operator ==(TechnicalParametersDefinition lhs, TechnicalParametersDefinition rhs)
        {
            return object.Equals(lhs, rhs);
        }

        public static bool operator !=(TechnicalParametersDefinition lhs, TechnicalParametersDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
