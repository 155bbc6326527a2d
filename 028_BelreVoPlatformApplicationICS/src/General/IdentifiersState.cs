/*
 * Immutable snapshot of an identifier list and an optional list of active identifiers, compared by
 * order-sensitive sequence equality. The hash is computed once in the constructor: each list's
 * enumerable hash code is fed into an FNV digest, and 32 bits are read back.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BelreVo.Platform.Application.ICS.Linq;
using BelreVo.Platform.Application.ICS.General.Utilities;

namespace BelreVo.Platform.Application.ICS.General
{
    public class IdentifiersState : IEquatable<IdentifiersState>
    {
        private readonly IEnumerable<string> _identifiers;
        public IEnumerable<string> Identifiers
        {
            get
            {
                return _identifiers;
            }
        }

        private readonly IEnumerable<string> _activeIdentifiers;
        public IEnumerable<string> ActiveIdentifiers
        {
            get
            {
                return _activeIdentifiers;
            }
        }

        public static IdentifiersState Empty
        {
            get
            {
                return _empty;
            }
        }

        /// <summary>
        /// Shared instance whose two lists are empty, not null.
        /// </summary>
        private static readonly IdentifiersState _empty = new IdentifiersState(Enumerable.Empty<string>(), Enumerable.Empty<string>());

        public IdentifiersState(IEnumerable<string> ids, IEnumerable<string> activeIds)
        {
            if (ids == null)
                throw new ArgumentNullException(nameof(ids));

            // build hash using FNV
            FnvMessageDigest messageDigest = new FnvMessageDigest();

            // ToList copies the input, so later changes to the source sequences alter neither this
            // state nor its hash.
            _identifiers = ids.ToList();
            messageDigest.Update(BitConverter.GetBytes(Identifiers.GetEnumerableHashCode()));

            // Null active IDs are kept as null and left out of the hash; Equals treats null as
            // different from an empty list.
            if (activeIds != null)
            {
                _activeIdentifiers = activeIds.ToList();
                messageDigest.Update(BitConverter.GetBytes(ActiveIdentifiers.GetEnumerableHashCode()));
            }

            messageDigest.DoFinal();
            HashCode = BitConverter.ToInt32(messageDigest.Get32BitHash(), 0);
        }

        public override bool Equals(object rhs)
        {
            if (rhs == null)
            {
                return false;
            }

            if (ReferenceEquals(this, rhs))
            {
                return true;
            }

            return Equals(rhs as IdentifiersState);
        }

        public bool Equals(IdentifiersState rhs)
        {
            if (rhs == null)
            {
                return false;
            }

            if (ReferenceEquals(this, rhs))
            {
                return true;
            }

            if (!Identifiers.SequenceEqual(rhs.Identifiers))
                return false;

            bool bIsEmpty1 = ActiveIdentifiers == null;
            bool bIsEmpty2 = rhs.ActiveIdentifiers == null;
            // When both are present they are compared element by element in order, so ["a","b"]
            // and ["b","a"] differ.
            if (!bIsEmpty1 && !bIsEmpty2)
                return ActiveIdentifiers.SequenceEqual(rhs.ActiveIdentifiers);

            // Otherwise they are equal only if both are null.
            return bIsEmpty1 && bIsEmpty2;
        }

        private int HashCode { get; set; }
        public override int GetHashCode()
        {
            return HashCode;
        }
    }
}
