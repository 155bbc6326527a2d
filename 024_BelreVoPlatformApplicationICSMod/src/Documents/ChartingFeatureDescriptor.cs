/*
 * Identifies a charting feature, without its data, by an identifier, a description and a released
 * version made of major, minor and letter parts. Instances are immutable and compare by value over
 * all five fields. Two separately built descriptors with the same values are therefore equal and
 * hash alike, which is what lets ChartingFeatureCollection recognise the freshly created empty
 * sentinel descriptor.
 */
using System;
using System.Diagnostics.Contracts;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// Describes the descriptor (but not the actual data) of a charting feature which can be relevant for
    /// import.
    /// </summary>
    /// <remarks>Be careful to never change a descriptor!</remarks>
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class ChartingFeatureDescriptor : IEquatable<ChartingFeatureDescriptor>
    {
        private readonly string _featureIdentifier;
        private readonly string _description;
        private readonly int _releasedMajorVersion;
        private readonly int _releasedMinorVersion;
        private readonly string _releasedLetterVersion;

        [JsonProperty("FeatureIdentifier")]
        public string FeatureIdentifier
        {
            [Pure]
            get
            {
                return _featureIdentifier;
            }
        }

        [JsonProperty("Description")]
        public string Description
        {
            [Pure]
            get
            {
                return _description;
            }
        }

        [JsonProperty("ReleasedMajorVersion")]
        public int ReleasedMajorVersion
        {
            [Pure]
            get
            {
                return _releasedMajorVersion;
            }
        }

        [JsonProperty("ReleasedMinorVersion")]
        public int ReleasedMinorVersion
        {
            [Pure]
            get
            {
                return _releasedMinorVersion;
            }
        }

        [JsonProperty("ReleasedLetterVersion")]
        public string ReleasedLetterVersion
        {
            [Pure]
            get
            {
                return _releasedLetterVersion;
            }
        }

        /// <summary>
        /// All three string arguments must be non-blank, while the two version numbers have no
        /// range check and may be zero or negative.
        /// </summary>
        public ChartingFeatureDescriptor(string featureIdentifier, string description, int releasedMajorVersion, int releasedMinorVersion, string releasedLetterVersion)
        {
            Contract.Requires(!String.IsNullOrWhiteSpace(featureIdentifier));
            Contract.Requires(!String.IsNullOrWhiteSpace(description));
            Contract.Requires(!String.IsNullOrWhiteSpace(releasedLetterVersion));

            _featureIdentifier = featureIdentifier;
            _description = description;
            _releasedMajorVersion = releasedMajorVersion;
            _releasedMinorVersion = releasedMinorVersion;
            _releasedLetterVersion = releasedLetterVersion;
        }

        [Pure]
        public override int GetHashCode()
        {
            unchecked
            {
                // Seeds with 17 and multiplies by 31 before adding each field. For example, after
                // the identifier the hash is 17 * 31 + h = 527 + h, where h is the identifier's
                // hash. The unchecked block lets later products wrap around on overflow instead of
                // throwing.
                int hash = 17;

                hash = hash * 31 + FeatureIdentifier.GetHashCode();
                hash = hash * 31 + Description.GetHashCode();
                // The integer version parts are added directly rather than hashed, so major 2013
                // adds exactly 2013 at this step.
                hash = hash * 31 + ReleasedMajorVersion;
                hash = hash * 31 + ReleasedMinorVersion;
                hash = hash * 31 + ReleasedLetterVersion.GetHashCode();

                return hash;
            }
        }

        [Pure]
        public override bool Equals(Object obj)
        {
            if (obj == null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Uses an exact type check before the typed comparison. Because the class is sealed,
            // this only rejects objects of other types.
            if (obj.GetType() != typeof(ChartingFeatureDescriptor)) return false;
            return Equals(obj as ChartingFeatureDescriptor);
        }

        [Pure]
        public bool Equals(ChartingFeatureDescriptor descriptor)
        {
            if (descriptor == null) return false;
            if (ReferenceEquals(this, descriptor)) return true;
            // Compares the same five fields that GetHashCode mixes in, so equal descriptors always
            // produce equal hashes. String == is ordinal and case-sensitive, so letter versions
            // "A" and "a" differ.
            return FeatureIdentifier == descriptor.FeatureIdentifier
                && Description == descriptor.Description
                && ReleasedLetterVersion == descriptor.ReleasedLetterVersion
                && ReleasedMajorVersion == descriptor.ReleasedMajorVersion
                && ReleasedMinorVersion == descriptor.ReleasedMinorVersion;
        }
    }
}
