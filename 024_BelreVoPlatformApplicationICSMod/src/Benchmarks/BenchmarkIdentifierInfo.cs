using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Benchmarks
{
    /// <summary>
    /// The benchmark identifier Info.
    /// </summary>
    public class BenchmarkIdentifierInfo : IEquatable<BenchmarkIdentifierInfo>
    {
        /// <summary>
        /// The _dynamic id.
        /// </summary>
        private string _dynamicID;

        /// <summary>
        /// Initializes a new instance of the <see cref="BenchmarkIdentifierInfo"/> class.
        /// </summary>
        internal BenchmarkIdentifierInfo() { }

        /// <summary>
        /// Gets or sets the Dynamic ID.
        /// </summary>
        public string DynamicID
        {
            get
            {
                return this._dynamicID;
            }

            set
            {
                if (value != this._dynamicID)
                {
                    this._dynamicID = value;
                    // A new dynamic ID invalidates the earlier resolution, so it is resolved again
                    // on the next pass.
                    this.IsResolved = false;
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is dynamic.
        /// Determined by whether DynamicId is null or not
        /// </summary>
        public bool IsDynamic
        {
            get
            {
                // An empty string counts as not dynamic, which is how SetBenchmarks turns a
                // dynamic benchmark into a ticker.
                return !string.IsNullOrEmpty(this._dynamicID);
            }
        }

        /// <summary>
        /// Gets or sets the resolved IDs.
        /// </summary>
        public List<string> ResolvedIDs { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is resolved.
        /// </summary>
        public bool IsResolved { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is active.
        /// </summary>
        public bool IsActive { get; set; }

        /// <summary>
        /// Clones this instance.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public BenchmarkIdentifierInfo Clone()
        {
            // ResolvedIDs gets its own list so editing the clone does not change this instance;
            // ResolvedIDs must not be null.
            return new BenchmarkIdentifierInfo
            {
                _dynamicID = this._dynamicID,
                ResolvedIDs = new List<string>(this.ResolvedIDs),
                IsResolved = this.IsResolved,
                IsActive = this.IsActive
            };
        }

        /// <summary>
        /// Determines whether the specified <see cref="T:System.Object"/> is equal to this instance.
        /// </summary>
        /// <param name="obj">
        /// The <see cref="T:System.Object"/> to compare with this instance.
        /// </param>
        /// <returns>
        /// true if the specified <see cref="T:System.Object"/> is equal to this instance; otherwise, false.
        /// </returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (this == obj)
            {
                return true;
            }

            if (this.GetType() != obj.GetType())
            {
                return false;
            }

            return this.Equals(obj as BenchmarkIdentifierInfo);
        }

        /// <summary>
        /// Indicates whether the current object is equal to another object of the same type.
        /// </summary>
        /// <returns>
        /// true if the current object is equal to the <paramref name="other"/> parameter; otherwise, false.
        /// </returns>
        /// <param name="other">An object to compare with this object.</param>
        public bool Equals(BenchmarkIdentifierInfo other)
        {
            if (other == null)
            {
                return false;
            }

            // Value equality over every field, with ResolvedIDs compared in order; this is what
            // Union in AddBenchmarks relies on.
            return this.DynamicID == other.DynamicID && this.IsActive == other.IsActive && this.IsResolved == other.IsResolved && this.ResolvedIDs.SequenceEqual(other.ResolvedIDs);
        }

        /// <summary>
        /// Serves as a hash function for a particular type.
        /// </summary>
        /// <returns>
        /// An <see cref="T:System.Int32"/> that is the hash code for this instance.
        /// </returns>
        public override int GetHashCode()
        {
            // Hashes the ResolvedIDs contents in order, so equal instances with separate lists
            // hash alike.
            return (this.DynamicID != null ? this.DynamicID.GetHashCode() : 0) ^ this.IsActive.GetHashCode() ^ this.IsResolved.GetHashCode() ^ this.ResolvedIDs.Aggregate(17, (hash, id) => unchecked((hash * 31) + (id != null ? id.GetHashCode() : 0)));
        }

        /// <summary>
        /// Determines whether the specified collections are equal.
        /// </summary>
        /// <param name="first">
        /// The first collection.
        /// </param>
        /// <param name="second">
        /// The second collection.
        /// </param>
        /// <returns>
        /// true if the specified collections are equal; otherwise, false.
        /// </returns>
        public static bool AreEqual(IList<BenchmarkIdentifierInfo> first, IList<BenchmarkIdentifierInfo> second)
        {
            Contract.Requires(first != null);
            Contract.Requires(second != null);
            // Compares item by item in order; different lengths give false without entering the
            // loop.
            var hasDifferences = (first.Count != second.Count);
            for (var index = 0; (index < first.Count) && !hasDifferences; index++)
            {
                var firstInfo = first[index];
                var secondInfo = second[index];
                hasDifferences |= (firstInfo.DynamicID != secondInfo.DynamicID);
                hasDifferences |= (firstInfo.IsActive != secondInfo.IsActive);
                hasDifferences |= (firstInfo.IsResolved != secondInfo.IsResolved);
                hasDifferences |= !firstInfo.ResolvedIDs.SequenceEqual(secondInfo.ResolvedIDs);
            }

            return !hasDifferences;
        }
    }
}
