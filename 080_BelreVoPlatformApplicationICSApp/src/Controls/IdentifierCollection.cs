using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// Immutable type providing collection semantics for a set of identifiers (e.g. from an ICS or
    /// quote manager input control).  This wrapper allows you to query the collection of identifiers
    /// currently in the set, the subset of active identifiers, and the 'current' identifier (a
    /// designated member of the active set).
    /// </summary>
    /// <remarks>
    /// This class is used for many purposes within the framework of the various ICS and quote
    /// manager applications, particularly as the default identifier value for UI input controls such
    /// as <see cref="IdentifierInputController"/>.  The <see cref="IdentifierCollection"/> type is
    /// far more powerful than a simple string to represent identifiers.  It allows one to specify
    /// the concepts of both an 'active' identifier, and a 'current' identifier, as well as a wider
    /// 'all' set.  In certain circumstances, this is a much more rich set of semantics to describe
    /// the set and 'tab-focused' state of a collection of identifiers, as well as what is  subject
    /// to application or screen service calls.
    /// </remarks>
    public class IdentifierCollection : IEquatable<IdentifierCollection>
    {
        /// <summary>
        /// Returns the shared instance of an empty collection.
        /// </summary>
        /// <remarks>
        /// There is always a single shared instance of an empty collection.
        /// </remarks>
        public static IdentifierCollection Empty { get { return _Empty; } }

        /// <summary>
        /// Built through the private constructor, so the invariant check runs once here; every
        /// empty result in this class is this same instance and compares equal by value.
        /// </summary>
        private static readonly IdentifierCollection _Empty = new IdentifierCollection(string.Empty, new string[0], new string[0]);

        /// <summary>
        /// Create a new collection containing a single identifier.
        /// </summary>
        /// <param name="id">Single identifier to be used as all, active, and current.</param>
        /// <returns>A new collection containing a single identifier.</returns>
        /// <remarks>
        /// If the <paramref name="id"/> is <see langword="null"/> or empty, the empty collection
        /// will be returned.
        /// </remarks>
        public static IdentifierCollection Single(string id)
        {
            // Null and empty both map to Empty, because an empty identifier may not appear in the
            // all set.
            if (string.IsNullOrEmpty(id))
                return Empty;

            // One array serves as both active and all; this is fine only because no member ever
            // writes into these arrays after construction.
            var idArray = new[] { id };
            return new IdentifierCollection(id, idArray, idArray);
        }

        /// <summary>
        /// Create a new collection using all of the identifiers from another as both the active and
        /// 'all' identifiers.
        /// </summary>
        /// <param name="ids">The identifier strings to be used for both active and 'all'.</param>
        /// <returns>A new collection containing all of the given identifiers.</returns>
        /// <remarks>
        /// If <paramref name="ids"/> is <see langword="null" />,
        /// <see cref="ArgumentNullException" /> is thrown. <paramref name="ids"/> may not contain
        /// nulls, empty strings or duplicates, and if it has no identifiers the empty collection
        /// will be returned.  The first identifier becomes the current one.
        /// </remarks>
        /// <exception name="ArgumentNullException">Thrown if any enumerable is null.</exception>
        public static IdentifierCollection AllActive(IEnumerable<string> ids)
        {
            if (ids == null)
                throw new ArgumentNullException("ids");

            // ids is enumerated up to three times here (Any, First, then the copy); a lazy
            // sequence with side effects would run each time.
            if (!ids.Any())
                return Empty;

            // This public constructor copies ids into separate arrays, so the caller can change
            // its sequence later without affecting this instance.
            return new IdentifierCollection(ids.First(), ids, ids);
        }

        // backing fields

        private readonly string _Current;
        /// <summary>
        /// These arrays are never mutated after construction, which lets WithCurrent and Without
        /// share them between instances.
        /// </summary>
        private readonly string[] _Active;
        private readonly string[] _All;

        /// <summary>
        /// Currently active identifier, a member of <see cref="Active"/>.  Used to focus a subset of
        /// operations, such as when a user navigates and myriad services need to be notified of
        /// the newly current (or 'in focus') identifier.  Note that the implied invariant is that
        /// the <see cref="Current"/> identifier is a member of <see cref="Active"/> (and also
        /// <see cref="All"/> as <see cref="Active"/> is by definition a subset of
        /// <see cref="All"/>).
        /// </summary>
        public string Current { get { return _Current; } }

        /// <summary>
        /// The set of identifiers currently active.  These are identifiers that will receive
        /// information such as news items, or qualified searches.  This set of identifiers is a
        /// subset of the <see cref="All"/> set of identifiers, which is another invariant implied
        /// by this wrapper.
        /// </summary>
        public ReadOnlyCollection<string> Active { get { return Array.AsReadOnly(_Active); } }

        /// <summary>
        /// The full 'all' set of identifiers, of which <see cref="Active"/> is a subset.
        /// </summary>
        public ReadOnlyCollection<string> All { get { return Array.AsReadOnly(_All); } }


        /// <summary>
        /// Create a identifier collection with a given current identifier, a set of 'active'
        /// identifiers, and a full set ('all') of identifiers.
        /// </summary>
        /// <param name="current">The initial 'current' identifier.</param>
        /// <param name="active">The initial 'active' identifier set.</param>
        /// <param name="all">
        /// The initial full 'all' identifier set.
        /// </param>
        /// <remarks>
        /// The current identifier, if not null or empty, must be a member of the
        /// <paramref name="active"/> list.  <paramref name="active"/> must be a subset of
        /// <paramref name="all"/>, and <paramref name="all"/> must not have duplicates or
        /// null/empty entries.  Entries in <paramref name="active"/> must be in the same order as in
        /// <paramref name="all"/> (that is, <paramref name="active"/> must be a
        /// subsequence of <paramref name="all"/>).
        /// </remarks>
        public IdentifierCollection(string current, IEnumerable<string> active, IEnumerable<string> all)
        {
            if (active == null)
                throw new ArgumentNullException("active");
            if (all == null)
                throw new ArgumentNullException("all");
            // A null current becomes "", the same value used for "no current", so that Equals and
            // VerifyInvariants see one form.
            _Current = current ?? "";
            _Active = active.ToArray();
            _All = all.ToArray();
            VerifyInvariants();
        }

        // private constructor for performance when we can guarantee no copies need to be made
        private IdentifierCollection(string current, string[] active, string[] all)
        {
            // No null check on current here; every caller passes a value that is not null, or ""
            // when there is none.
            _Current = current;
            _Active = active;
            _All = all;
            VerifyInvariants();
        }

        // invariants on instances
        private void VerifyInvariants()
        {
            // "" means no current and is the one value allowed outside the active list.
            if (_Current != "" && !_Active.Contains(_Current))
                throw new ArgumentException("Active identifier list must contain the current identifier");
            // The null and empty check below looks only at all; active entries are covered because
            // active must be a subset of all.
            if (_Active.Except(_All).Any())
                throw new ArgumentException("Full identifier list must be a superset of active list");
            if (_Active.Distinct().Count() < _Active.Length)
                throw new ArgumentException("Active identifier list may not have duplicate entries");
            if (_All.Distinct().Count() < _All.Length)
                throw new ArgumentException("Full identifier list may not have duplicate entries");
            if (_All.Any(s => string.IsNullOrEmpty(s)))
                throw new ArgumentException("Identifier list may not have null or empty entries");
            // Example: with all = a,b,c the active list b,c passes, while c,b fails because
            // filtering all by active gives b,c.
            if (!_All.Where(s => _Active.Contains(s)).SequenceEqual(_Active))
                throw new ArgumentException("Active and full identifier lists must have compatible ordering");
        }

        // utility functions

        /// <summary>
        /// Returns a copy of this collection, but with <paramref name="id"/> as the new current
        /// identifier.  If <paramref name="id"/> is already the current identifier,
        /// <see langword="this"/> is returned.  If it is not a member of the <see cref="All"/> set
        /// of identifiers, it is appended to both the active and the full sets.
        /// </summary>
        /// <param name="id">The new identifier to be current in the collection.</param>
        /// <returns>
        /// <see langword="this"/> if <paramref name="id"/> is <see cref="Current"/>, a new
        /// collection otherwise.  If <paramref name="id"/> is in the <see cref="Active"/> set, the
        /// set of active identifiers is unchanged in the copy, otherwise <paramref name="id"/> is
        /// added to it.</returns>
        /// <exception name="ArgumentNullException"><paramref name="id"/> is null</exception>
        public IdentifierCollection WithCurrent(string id)
        {
            if (id == null)
                throw new ArgumentNullException("id");
            if (_Current == id)
                return this;

            string[] newActive = null;
            string[] newAll = null;
            // Already active: the sets stay the same and only the current identifier changes.
            if (_Active.Contains(id))
            {
                newAll = _All;
                newActive = _Active;
            }
            // present but inactive, this will make it active necessarily
            else if (_All.Contains(id))
            {
                newAll = _All;
                // Filtering all rather than appending to active keeps active a subsequence of all.
                // Example: all a,b,c with active a,c and id b gives a,b,c.
                newActive = _All.Where(i => _Active.Contains(i) || i == id).ToArray();
            }
            else // does not exist in our sets yet
            {
                // A new id goes at the end of both lists, which keeps the ordering rule.
                newAll = new string[_All.Length + 1];
                Array.Copy(_All, newAll, _All.Length);
                newAll[_All.Length] = id;
                newActive = new string[_Active.Length + 1];
                Array.Copy(_Active, newActive, _Active.Length);
                newActive[_Active.Length] = id;
            }

            return new IdentifierCollection(id, newActive, newAll);
        }

        /// <summary>
        /// Returns a copy of this collection, but without <paramref name="id"/> in this or any
        /// state set.  This results in a new current identifier, if the current is the argument.
        /// </summary>
        /// <param name="id">The identifier to be removed from all sets.</param>
        /// <returns>
        /// A new collection if <paramref name="id"/> is in <see cref="All"/>, otherwise
        /// <see langword="this"/> identifier collection.
        /// </returns>
        /// <exception name="ArgumentNullException"><paramref name="id"/> is null</exception>
        public IdentifierCollection Without(string id)
        {
            if (id == null)
                throw new ArgumentNullException("id");
            if (!_All.Contains(id))
                return this;

            string[] newActive;
            if (_Active.Contains(id))
                newActive = _Active.Where(i => i != id).ToArray();
            else
                newActive = _Active;
            var newAll = _All.Where(i => i != id).ToArray();

            string newCurrent = _Current;
            if (id == _Current)
                newCurrent = newActive.FirstOrDefault() ?? "";

            return new IdentifierCollection(newCurrent, newActive, newAll);
        }

        /// <summary>
        /// Convert the receiver to an <see cref="IdentifiersState"/> instance (the primary means of
        /// serializing identifier sets).
        /// </summary>
        /// <returns>An <see cref="IdentifiersState"/> with the same semantic values.</returns>
        public IdentifiersState ToIdentifiersState()
        {
            // in the special case where the current identifier is not the first in the active set,
            // we need to force the current to be first
            if (_Active.Length > 1 && _Current != "" && _Current != _Active[0])
            {
                var idList = new List<string>(_Active);
                idList.Remove(_Current);
                idList.Insert(0, _Current);
                return new IdentifiersState(All, idList);
            }
            return new IdentifiersState(All, Active);
        }

        /// <summary>
        /// Convert an <see cref="IdentifiersState" /> instance into a new
        /// <see cref="IdentifierCollection" />.
        /// </summary>
        /// <param name="state">The <see cref="IdentifiersState" /> to convert.</param>
        /// <returns>A new <see cref="IdentifierCollection" /> containing the converted data.</returns>
        public static IdentifierCollection IdentifierStateToCollection(IdentifiersState state)
        {
            // A state whose lists are null reads back as empty lists, giving a collection equal to
            // Empty.
            var active = state.ActiveIdentifiers ?? Enumerable.Empty<string>();
            var all    = state.Identifiers       ?? Enumerable.Empty<string>();
            // The first active entry becomes current, matching the order ToIdentifiersState
            // writes.
            var allList = all.ToList();
            return new IdentifierCollection(active.FirstOrDefault() ?? "", active.OrderBy(s => allList.IndexOf(s)), allList);
        }
        
        // Equatable contract

        /// <summary>
        /// Indicates whether the current identifier collection is equal to another identifier
        /// collection.
        /// </summary>
        /// <param name="other">An collection to compare to the receiver.</param>
        /// <returns>
        /// <see langword="true" /> if <paramref name="other"/> is an identifier collection and all
        /// three state sets (all, active, current) are the same, otherwise <see langword="false" />.
        /// </returns>
        public bool Equals(IdentifierCollection other)
        {
            if (other == null)
                return false;
            return _Current == other._Current &&
                _Active.SequenceEqual(other._Active) &&
                _All.SequenceEqual(other._All);
        }

        /// <summary>
        /// Indicates whether the current identifier collection is equal to another object.
        /// </summary>
        /// <param name="obj">Another object to compare to the receiver.</param>
        /// <returns>
        /// <see langword="true" /> if <paramref name="obj"/> is an identifier collection and all
        /// three state sets (all, active, current) are the same, otherwise <see langword="false" />.
        /// </returns>
        public override bool Equals(object obj)
        {
            return Equals(obj as IdentifierCollection);
        }

        /// <summary>
        /// Computes a hash code for the identifier collection.
        /// </summary>
        /// <returns>
        /// A hash code based on the all, active, and current state sets.
        /// </returns>
        public override int GetHashCode()
        {
            // Multiplying by 17 between the groups makes the same ids hash differently as active
            // and as all. XOR inside a group ignores order; that is allowed because equal
            // collections still hash alike.
            int hash = _Current?.GetHashCode() ?? 0;
            hash = unchecked(hash * 17);
            foreach (var i in Active)
                hash ^= i.GetHashCode();
            hash = unchecked(hash * 17);
            foreach (var i in All)
                hash ^= i.GetHashCode();
            return hash;
        }

        /// <summary>
        /// Provides a prettily formatted, and extensive, description alongside all identifiers
        /// containing their role (all, active, or current) in the collection.
        /// </summary>
        /// <returns>Detailed description of the identifier collection.</returns>
        public override string ToString()
        {
            var ids = new List<string>();
            foreach (var id in All)
            {
                if (Current == id)
                    ids.Add(string.Format("[C] '{0}'", id));
                else if (Active.Contains(id))
                    ids.Add(string.Format("[A] '{0}'", id));
                else
                    ids.Add(string.Format("[I] '{0}'", id));
            }

            // This contract sits after the loop but still applies to the whole method, as Code
            // Contracts rewrites it as a postcondition.
            Contract.Ensures(Contract.Result<string>() != null);
            
            return string.Format("{{ {0} }}", string.Join(", ", ids));
        }
    }
}
