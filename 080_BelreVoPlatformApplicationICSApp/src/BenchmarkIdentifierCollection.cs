using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Controls;

namespace BelreVo.Platform.Application.ICS.Application
{   
    /// <summary>
    /// Represents a collection of benchmark identifiers active in an application. 
    /// </summary>
    public class BenchmarkIdentifierCollection : IEquatable<BenchmarkIdentifierCollection>
    {
        /// <summary>
        /// A value indicating the current benchmark identifier.
        /// </summary>
        readonly string _Current;

        /// <summary>
        /// A read-only collection of all benchmark identifiers, including those not active.
        /// </summary>
        readonly ReadOnlyCollection<BenchmarkIdentifier> _Benchmarks;

        /// <summary>
        /// A read-only collection of active benchmark identifiers.
        /// </summary>
        readonly ReadOnlyCollection<BenchmarkIdentifier> _ActiveBenchmarks;

        /// <summary>
        /// A value indicating the state for each identifier.
        /// </summary>
        readonly IDictionary<BenchmarkIdentifier, BenchmarkState> _States;

        /// <summary>
        /// An empty collection of identifiers with no active benchmarks.
        /// </summary>
        static readonly BenchmarkIdentifierCollection _Empty = new BenchmarkIdentifierCollection(string.Empty,
            new BenchmarkIdentifier[0],
            new Dictionary<BenchmarkIdentifier, BenchmarkState>());

        /// <summary>
        /// Gets an empty collection of benchmark identifiers.
        /// </summary>
        /// <value>
        /// An empty <see cref="BenchmarkIdentifierCollection"/>.
        /// </value>
        public static BenchmarkIdentifierCollection Empty
        {
            get { return _Empty; }
        }
        /// <summary>
        /// Creates a collection from the specified benchmark identifiers.
        /// </summary>
        /// <param name="infos">
        /// An enumeration of benchmark identifier information.
        /// </param>
        /// <returns>
        /// A <see cref="BenchmarkIdentifierCollection"/> containing the specified benchmark identifiers.
        /// </returns>
        public static BenchmarkIdentifierCollection From(IEnumerable<BenchmarkIdentifierInfo> infos)
        {
            if (infos == null)
            {
                throw new ArgumentNullException("infos");
            }

            var benchmarks = new List<BenchmarkIdentifier>();
            var states = new Dictionary<BenchmarkIdentifier, BenchmarkState>();
            foreach (BenchmarkIdentifierInfo info in infos)
            {
                BenchmarkIdentifier benchmark;
                // A dynamic info keeps its dynamic ID whether it is resolved or not. A non-dynamic
                // info must be resolved to exactly one ID, which becomes the static value.
                // Anything else makes the whole build throw.
                if (info.IsDynamic)
                {
                    benchmark = BenchmarkIdentifier.Dynamic(info.DynamicID);
                }
                else if (info.IsResolved && info.ResolvedIDs != null && info.ResolvedIDs.Count == 1)
                {
                    benchmark = BenchmarkIdentifier.Static(info.ResolvedIDs[0]);
                }
                else
                {
                    throw new InvalidOperationException("Unsupported benchmark identifier");
                }

                benchmarks.Add(benchmark);
                // States are keyed by identifier. If two infos map to the same identifier, the
                // list holds it twice, but the later info's state wins for both entries.
                states[benchmark] = new BenchmarkState() { IsActive = info.IsActive, IsResolved = info.IsResolved, Constituents = info.IsResolved ? info.ResolvedIDs.ToArray() : Enumerable.Empty<string>() };
            }

            // Current is the last ID of the last active benchmark that is resolved with at least
            // one ID. For example, active [x] followed by active [y, z] gives "z". When no
            // benchmark qualifies, Current is empty.
            var current = infos.Where(x => x.IsActive).LastOrDefault(i => i.IsResolved && i.ResolvedIDs.Any());
            return new BenchmarkIdentifierCollection(current == null ? string.Empty : current.ResolvedIDs.Last(), benchmarks.ToArray(), states);
        }

        /// <summary>
        /// Gets all benchmark identifiers in the collection, including those not active.
        /// </summary>
        /// <value>
        /// A <see cref="ReadOnlyCollection{BenchmarkIdentifier}"/> containing all benchmark identifiers.
        /// </value>
        public ReadOnlyCollection<BenchmarkIdentifier> All
        {
            get { return _Benchmarks; }
        }

        /// <summary>
        /// Gets the subset of benchmark identifiers that are active in the collection.
        /// </summary>
        /// <value>
        /// A <see cref="ReadOnlyCollection{BenchmarkIdentifier}"/> containing the active benchmark identifiers.
        /// </value>
        public ReadOnlyCollection<BenchmarkIdentifier> Active
        {
            get { return _ActiveBenchmarks; }
        }

        /// <summary>
        /// Gets the currently selected identifier in the collection.
        /// </summary>
        /// <value>
        /// A <see cref="string"/> containing the the selected benchmark identifier.
        /// </value>
        /// <remarks>
        /// The current identifier is typically one of the active benchmark identifiers. If there are no
        /// active identifiers, this value is set to an empty string (<see cref="string.Empty"/>) to
        /// indicate that no benchmark identifier is currently selected.
        /// </remarks>
        public string Current
        {
            get { return _Current; }
        }

        /// <summary>
        /// Every entry of ids must be a key in states. Otherwise the Active filter here and later
        /// lookups throw KeyNotFoundException.
        /// </summary>
        private BenchmarkIdentifierCollection(
            string current,
            BenchmarkIdentifier[] ids,
            IDictionary<BenchmarkIdentifier, BenchmarkState> states)
        {
            _Current = current;
            _Benchmarks = Array.AsReadOnly(ids);
            _States = states;
            _ActiveBenchmarks = Array.AsReadOnly(
                ids.Where(b => states[b].IsActive).ToArray());
        }

        /// <summary>
        /// Converts the collection into a set of identifiers that can be used by an ICS application.
        /// </summary>
        /// <returns>
        /// The created <see cref="IdentifierCollection">IdentifierCollection</see>.
        /// </returns>
        public IdentifierCollection ToIdentifiers()
        {
            var active = _Current;
            var resolved = _Benchmarks.Where(b => _States[b].IsResolved);
            // Distinct keeps the first-seen order, so benchmark order decides identifier order.
            var allIdentifiers = _Benchmarks.Where(b => _States[b].IsActive && _States[b].IsResolved).Select(b => _States[b].Constituents).Flatten().Distinct();
            var activeIdentifiers = resolved.Select(b => _States[b].Constituents).Flatten().Distinct();
            return new IdentifierCollection(active, allIdentifiers, activeIdentifiers);
        }

        public BenchmarkIdentifierCollection Reconcile(IdentifierCollection ids)
        {
            if (ids == null)
            {
                throw new ArgumentNullException("ids");
            }

            // When the incoming set already matches this collection's projection, the same
            // instance is returned. Callers can therefore detect "no change" by reference.
            var currentIds = ToIdentifiers();
            if (ids.Equals(currentIds))
            {
                return this;
            }

            var benchmarks = new List<BenchmarkIdentifier>(_Benchmarks);
            var newStates = new Dictionary<BenchmarkIdentifier, BenchmarkState>(_States);

            var inputIds = new HashSet<string>(ids.All);
            var allCurrentIds = new HashSet<string>(currentIds.All);
            // removedIds holds identifiers this collection produced but the input no longer
            // contains.
            var removedIds = new HashSet<string>(allCurrentIds);
            removedIds.ExceptWith(inputIds);
            foreach (BenchmarkIdentifier benchmark in _Benchmarks)
            {
                BenchmarkState state = _States[benchmark];
                // An unresolved benchmark has no constituents to check, so it always survives this
                // pass.
                if (!state.IsResolved)
                {
                    continue;
                }

                // Losing even one constituent drops the whole benchmark, even if its other
                // constituents are still present.
                if (state.Constituents.Any(i => removedIds.Contains(i)))
                {
                    // The constituents for this benchmark has changed. As a result, the
                    // provided identifier sequence is different from the one we have in
                    // the current state. Since we cannot realistically figure out the
                    // right benchmark ID for this set of constituents, we're removing this
                    // benchmark from the collection, to be replaced further below.

                    benchmarks.Remove(benchmark);
                    newStates.Remove(benchmark);
                    continue;
                }
            }

            // Any incoming identifiers that are not covered by the remaining benchmarks
            // are treated as static benchmark IDs and added to the benchmark collection.
            allCurrentIds.ExceptWith(removedIds);
            foreach (string id in ids.All.Where(i => !allCurrentIds.Contains(i)))
            {
                var benchmark = BenchmarkIdentifier.Static(id);
                var state = new BenchmarkState() { IsActive = true, IsResolved = true, Constituents = new[] { id } };

                benchmarks.Add(benchmark);
                newStates[benchmark] = state;
                // Recording the id stops a duplicate in ids.All from adding a second static
                // benchmark for it.
                allCurrentIds.Add(id);
            }

            var activeInputIds = new HashSet<string>(ids.Active);
            var activeCurrentIds = new HashSet<string>();
            foreach (BenchmarkIdentifier benchmark in benchmarks)
            {
                BenchmarkState state = newStates[benchmark];
                // An unresolved benchmark keeps its previous active flag, because there is nothing
                // to match against the input.
                if (state.IsResolved)
                {
                    if (state.Constituents.All(i => activeInputIds.Contains(i)))
                    {
                        // A resolved benchmark is marked as active if all the identifiers
                        // of this benchmark are marked as active in the incoming set of
                        // identifiers.

                        state.IsActive = true;
                        activeCurrentIds.UnionWith(state.Constituents);
                    }
                    else
                    {
                        // Otherwise the benchmark stays in the collection but is marked
                        // as inactive.

                        state.IsActive = false;
                    }

                    // BenchmarkState is a struct, so state is a copy. Without this write-back, the
                    // IsActive change would be lost.
                    newStates[benchmark] = state;
                }
            }

            // The final phase is to add benchmarks for any active identifiers that don't have
            // constituent benchmarks (which could be the case when the application starts up,
            // since the last known active identifier may not have constituent benchmarks now).
            // We create a static benchmark for these identifiers, as before, to treat the
            // identifier just like any other benchmark identifier.
            foreach (string id in ids.Active.Where(i => !activeCurrentIds.Contains(i)))
            {
                var benchmark = BenchmarkIdentifier.Static(id);
                var state = new BenchmarkState() { IsActive = true, IsResolved = true, Constituents = new[] { id } };

                benchmarks.Add(benchmark);
                newStates[benchmark] = state;
                activeCurrentIds.Add(id);
            }

            // Now order the benchmark identifiers based on the order of identifiers
            // in the incoming set of identifiers. Before that, we need an appropriate
            // comparer to compare benchmark identifiers based on the order of constituent
            // identifiers.
            var comparer = new ComparisonComparer<BenchmarkIdentifier>((x, y) =>
            {
                BenchmarkState xState = newStates[x];
                BenchmarkState yState = newStates[y];

                int? xValue = default(int?);
                if (xState.IsResolved)
                {
                    // A benchmark's position is the smallest index of any of its constituents in
                    // ids.All. For example, constituents [c, a] in [a, b, c] give 0. A constituent
                    // missing from ids.All yields -1, which sorts first.
                    xValue = xState.Constituents.Min(i => (int?)ids.All.IndexOf(i));
                }

                int? yValue = default(int?);
                if (yState.IsResolved)
                {
                    yValue = yState.Constituents.Min(i => (int?)ids.All.IndexOf(i));
                }

                if (xValue != null && yValue != null)
                {
                    return xValue.Value.CompareTo(yValue.Value);
                }

                // An unresolved benchmark has no position. It is reported here and treated as
                // equal to anything.
                Debug.Assert(false,
                    "No way to compare at least one of the compared benchmark identifiers.");
                return 0;
            });

            // OrderBy is stable, so benchmarks with equal positions keep their prior relative
            // order.
            benchmarks = benchmarks.OrderBy(b => b, comparer).ToList();

            // Current is taken from the input as given, not derived from the benchmarks.
            return new BenchmarkIdentifierCollection(ids.Current, benchmarks.ToArray(), newStates);
        }

        /// <summary>
        /// Removes the specified benchmark identifier from the collection.
        /// </summary>
        /// <param name="id">
        /// A <see cref="BenchmarkIdentifier"/> to remove from the collection.
        /// </param>
        /// <returns>
        /// A new <see cref="BenchmarkIdentifierCollection"/> from which
        /// <paramref name="id"/> has been removed.
        /// </returns>
        public BenchmarkIdentifierCollection Without(BenchmarkIdentifier id)
        {
            if (id == null)
            {
                throw new ArgumentNullException("id");
            }

            // Removing an absent identifier returns the same instance.
            if (!_Benchmarks.Contains(id))
            {
                return this;
            }

            var benchmarks = _Benchmarks.Where(b => !b.Equals(id)).ToArray();

            var newStates = new Dictionary<BenchmarkIdentifier, BenchmarkState>(_States);
            newStates.Remove(id);

            var current = _Current;
            // Current is kept only while some remaining active, resolved benchmark still contains
            // it. Otherwise it moves to the first constituent of the first such benchmark, or
            // becomes empty when there is none.
            if (!newStates.Values.Any(s => s.IsActive && s.IsResolved && s.Constituents.Contains(current)))
            {
                var newCurrent = benchmarks.FirstOrDefault(b =>
                {
                    var state = newStates[b];
                    return state.IsActive && state.IsResolved && state.Constituents.Any();
                });

                current = newCurrent == null ? string.Empty : newStates[newCurrent].Constituents.First();
            }

            return new BenchmarkIdentifierCollection(current, benchmarks, newStates);
        }

        /// <summary>
        /// Adds the specified benchmark identifier to the collection. It is also marked active.
        /// </summary>
        /// <param name="id">
        /// A <see cref="BenchmarkIdentifier"/> to add to the collection.
        /// </param>
        /// <returns>
        /// A new <see cref="BenchmarkIdentifierCollection"/> with <paramref name="id"/> marked as active.
        /// </returns>
        public BenchmarkIdentifierCollection WithActive(BenchmarkIdentifier id)
        {
            if (id == null)
            {
                throw new ArgumentNullException("id");
            }

            // An identifier that is already active returns the same instance.
            if (_ActiveBenchmarks.Contains(id))
            {
                return this;
            }

            var benchmarks = new List<BenchmarkIdentifier>(_Benchmarks);
            var newStates = new Dictionary<BenchmarkIdentifier, BenchmarkState>(_States);

            BenchmarkState state;
            if (benchmarks.Contains(id))
            {
                state = newStates[id];
                // state is a struct copy, so the following write-back is what stores the change.
                state.IsActive = true;
                newStates[id] = state;
            }
            else
            {
                // A new static identifier resolves to its own value. A new dynamic one starts
                // unresolved with no constituents.
                state = new BenchmarkState() { IsActive = true };
                if (id.Type == BenchmarkIdentifierType.Static)
                {
                    state.IsResolved = true;
                    state.Constituents = new[] { id.Value };
                }
                else
                {
                    state.IsResolved = false;
                    state.Constituents = Enumerable.Empty<string>();
                }

                benchmarks.Add(id);
                newStates[id] = state;
            }

            var current = _Current;
            // An existing non-empty Current is never replaced. Only an empty one is filled from
            // the added benchmark.
            if (string.IsNullOrEmpty(current) && state.IsResolved && state.Constituents.Any())
            {
                current = state.Constituents.First();
            }

            return new BenchmarkIdentifierCollection(
                current,
                benchmarks.ToArray(),
                newStates);
        }

        /// <summary>
        /// Converts the benchmark identifiers in this collection into BenchmarkIdentifierInfo objects
        /// that can be used to serialize identifiers or pass data via a data-fetcher.
        /// </summary>
        /// <returns>
        /// An enumeration of <see cref="BenchmarkIdentifierInfo"/> values.
        /// </returns>
        public IEnumerable<BenchmarkIdentifierInfo> ToInfos()
        {
            var infos = new List<BenchmarkIdentifierInfo>();
            foreach (BenchmarkIdentifier benchmark in _Benchmarks)
            {
                BenchmarkIdentifierInfo info;
                if (benchmark.Type == BenchmarkIdentifierType.Dynamic)
                {
                    info = BenchmarkIdentifiersManager.CreateDynamicBenchmark(benchmark.Value);
                }
                else
                {
                    info = BenchmarkIdentifiersManager.CreateTickerBenchmark(benchmark.Value);
                }

                BenchmarkState state = _States[benchmark];
                info.IsActive = state.IsActive;
                info.IsResolved = state.IsResolved;
                // ResolvedIDs is overwritten from the state, so these values round-trip through
                // From.
                info.ResolvedIDs = state.Constituents.ToList();

                infos.Add(info);
            }

            return infos;
        }

        #region Equality

        /// <summary>
        /// Tests this <see cref="BenchmarkIdentifierCollection"/> for equality with another
        /// <see cref="BenchmarkIdentifierCollection"/>.
        /// </summary>
        /// <param name="other">
        /// The <see cref="BenchmarkIdentifierCollection"/> to test against this one for equality.
        /// </param>
        /// <returns>
        /// <c>true</c> if the values of this <see cref="BenchmarkIdentifierCollection"/> are equal to
        /// the values of <paramref name="other"/>; otherwise <c>false</c>.
        /// </returns>
        public bool Equals(BenchmarkIdentifierCollection other)
        {
            if (other == null)
            {
                return false;
            }

            // The state comparison runs only after the benchmark lists match, so each key is
            // expected in other. States compare constituents in order.
            return _Current == other._Current &&
                _Benchmarks.SequenceEqual(other._Benchmarks) &&
                _States.Keys.All(k => _States[k].Equals(other._States[k]));
        }

        /// <summary>
        /// Tests this <see cref="BenchmarkIdentifierCollection"/> for equality with another
        /// <see cref="object"/>. See remarks.
        /// </summary>
        /// <param name="obj">
        /// The <see cref="object"/> to test against this <see cref="BenchmarkIdentifierCollection"/> for equality.
        /// </param>
        /// <returns>
        /// <c>true</c> if <paramref name="obj"/> is a <see cref="BenchmarkIdentifierCollection"/> and is
        /// equal to this instance as determined by <see cref="System.Collections.Generic.EqualityComparer{T}"/>;
        /// otherwise <c>false</c>.
        /// </returns>
        public override bool Equals(object obj)
        {
            return Equals(obj as BenchmarkIdentifierCollection);
        }

        /// <summary>
        /// Serves as a hash function for this <see cref="BenchmarkIdentifierCollection"/> type,
        /// suitable for use in hashing algorithms and data structures like a hash table.
        /// </summary>
        /// <returns>
        /// A hash code for the instance of <see cref="BenchmarkIdentifierCollection"/>.
        /// </returns>
        public override int GetHashCode()
        {
            // XOR makes the result independent of benchmark order, and a benchmark listed twice
            // cancels out its own contribution.
            int hashCode = _Current.GetHashCode();
            hashCode = unchecked(hashCode * 17);
            foreach (BenchmarkIdentifier id in _Benchmarks)
            {
                hashCode ^= id.GetHashCode();
                hashCode ^= _States[id].GetHashCode();
            }

            return hashCode;
        }
        #endregion

        #region Debug

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            var states = _Benchmarks.Select(b =>
            {
                BenchmarkState state = _States[b];
                string status = state.IsActive ? "Active" : "Inactive";
                string resolution = state.IsResolved ? string.Format("Resolved, Constituents={{{0}}}", string.Join(", ", state.Constituents.ToArray())) : "Unresolved";
                return string.Format("{{{0} ({1}, {2}, {3})", b.Value, b.Type, status, resolution);
            });

            return string.Format("{{Current={0}, Benchmarks={{{1}}}}}", _Current, string.Join(", ", states.ToArray()));
        }
        #endregion

        #region BenchmarkState
        /// <summary>
        /// This is a value type: reading it from a dictionary yields a copy, so every change must
        /// be written back.
        /// </summary>
        struct BenchmarkState : IEquatable<BenchmarkState>
        {
            public bool IsActive;
            public bool IsResolved;
            public IEnumerable<string> Constituents;

            public bool Equals(BenchmarkState other)
            {
                // Constituents are compared in sequence order, so [a, b] and [b, a] are not equal.
                return IsActive == other.IsActive && IsResolved == other.IsResolved && Constituents.SequenceEqual(other.Constituents);
            }

            public override bool Equals(object obj)
            {
                return obj is BenchmarkState ? Equals((BenchmarkState) obj) : false;
            }

            public override int GetHashCode()
            {
                int hashCode = 0;
                // An active state contributes 0 and an inactive one contributes 1 before the
                // multiply, so the flags affect the hash.
                hashCode ^= IsActive ? 0 : 1;
                hashCode *= 17;
                hashCode ^= IsResolved ? 0 : 1;
                hashCode *= 17;
                foreach (string i in Constituents)
                {
                    hashCode ^= i.GetHashCode();
                }

                return hashCode;
            }
        }
        #endregion
    }
}
