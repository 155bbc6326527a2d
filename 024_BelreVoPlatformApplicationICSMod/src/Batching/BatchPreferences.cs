using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Exporting;

namespace BelreVo.Platform.Application.ICS.Model.Batching
{
    /// <summary>
    /// Batch preferences - used to store option values between sessions.
    /// This object is intentionally immutable.
    /// </summary>
    public class BatchPreferences : IEquatable<BatchPreferences>
    {
        /// <summary>
        /// The batch options.
        /// </summary>
        private readonly BatchOptions _batchOptions;

        /// <summary>
        /// The export options.
        /// </summary>
        private readonly ExportOptions _exportOptions;

        /// <summary>
        /// The last used job type.
        /// </summary>
        private readonly BatchJobType _defaultJobType;

        /// <summary>
        /// The batch options.
        /// </summary>
        public BatchOptions BatchOptions { get { return _batchOptions; } }

        /// <summary>
        /// The export options.
        /// </summary>
        public ExportOptions ExportOptions { get { return _exportOptions; } }

        /// <summary>
        /// The last used job type.
        /// </summary>
        public BatchJobType DefaultJobType { get { return _defaultJobType; } }

        /// <summary>
        /// Initializes a new instance of the <see cref="BatchPreferences"/> class.
        /// </summary>
        /// <param name="batchOptions">The batch options.</param>
        /// <param name="exportOptions">The export options.</param>
        /// <param name="defaultJobType">The default job type.</param>
        public BatchPreferences(BatchOptions batchOptions,
                                ExportOptions exportOptions,
                                BatchJobType defaultJobType)
        {
            // Both option objects must be non-null, because Equals and GetHashCode dereference
            // them without checks.
            Contract.Requires(batchOptions != null);
            Contract.Requires(exportOptions != null);

            _batchOptions = batchOptions;
            _exportOptions = exportOptions;
            // The enum is stored as given; values outside the defined members are not rejected.
            _defaultJobType = defaultJobType;
        }

        /// <summary>
        /// Copies the batch preferences, replacing whichever individual settings were passed in
        /// </summary>
        /// <param name="batchOptions">The new batch options.</param>
        /// <param name="exportOptions">The new export options.</param>
        /// <param name="defaultJobType">The new default job type.</param>
        /// <returns>A new instance of BatchPreferences</returns>
        public BatchPreferences With(
            BatchOptions batchOptions = null,
            ExportOptions exportOptions = null,
            BatchJobType? defaultJobType = null)
        {
            // Null means "keep the current value", so With cannot clear a setting. Calling it with
            // no arguments returns an equal but distinct copy.
            return new BatchPreferences(
                batchOptions ?? _batchOptions,
                exportOptions ?? _exportOptions,
                defaultJobType ?? _defaultJobType);
        }

        /// <summary>
        /// Serializes the values in a BatchPreferences.
        /// </summary>
        /// <param name="preferences">The preferences.</param>
        /// <returns>Serialized preferences</returns>
        public static string Serialize(BatchPreferences preferences)
        {
            // A new serializer is created for each call; no state is shared between calls.
            var batchPrefsSerializer = new BatchPreferencesSerializer();
            return batchPrefsSerializer.Serialize(preferences);
        }

        /// <summary>
        /// Deserializes the values in a serialized BatchPreferences.
        /// </summary>
        /// <param name="serializedPreferences">The serialized preferences.</param>
        /// <returns>Deserialized preferences</returns>
        public static BatchPreferences Deserialize(string serializedPreferences)
        {
            var batchPrefsSerializer = new BatchPreferencesSerializer();
            return batchPrefsSerializer.Deserialize(serializedPreferences);
        }

        #region Equality Methods

        /// <summary>
        /// Determines whether the specified <see cref="object"/> is equal to this instance.
        /// </summary>
        /// <param name="obj">The <see cref="object"/> to compare with this instance.</param>
        /// <returns>
        /// 	<c>true</c> if the specified <see cref="object"/> is equal to this instance; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            if (ReferenceEquals(this, obj))
            {
                return true;
            }
            // An exact type match is required, so a subclass instance never equals a base
            // instance.
            if (obj.GetType() != this.GetType())
            {
                return false;
            }
            return Equals((BatchPreferences)obj);
        }

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>
        /// A hash code for this instance, suitable for use in hashing algorithms and data structures like a hash table.
        /// </returns>
        public override int GetHashCode()
        {
            // Overflow from the multiplications wraps instead of throwing. Multiplying by the odd
            // number 397 before each XOR spreads the bits, so swapped field values usually produce
            // different hashes. For example, hashes 1 and 2 with job type 0 give ((1*397)^2)*397 =
            // 399*397 = 158403.
            unchecked
            {
                int result = _batchOptions.GetHashCode();
                result = (result * 397) ^ _exportOptions.GetHashCode();
                result = (result * 397) ^ (int)_defaultJobType;
                return result;
            }
        }

        /// <summary>
        /// Implements the operator ==.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>The result of the operator.</returns>
        public static bool operator ==(BatchPreferences left, BatchPreferences right)
        {
            // object.Equals handles nulls: two nulls are equal, and one null is unequal to any
            // instance.
            return Equals(left, right);
        }

        /// <summary>
        /// Implements the operator !=.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>The result of the operator.</returns>
        public static bool operator !=(BatchPreferences left, BatchPreferences right)
        {
            return !Equals(left, right);
        }

        /// <summary>
        /// Indicates whether the current object is equal to another object of the same type.
        /// </summary>
        /// <param name="other">An object to compare with this object.</param>
        /// <returns>
        /// true if the current object is equal to the <paramref name="other"/> parameter; otherwise, false.
        /// </returns>
        public bool Equals(BatchPreferences other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            // Equality compares all three fields by value, which matches the fields used in
            // GetHashCode.
            return _batchOptions.Equals(other._batchOptions) &&
                   _exportOptions.Equals(other._exportOptions) &&
                   _defaultJobType == other._defaultJobType;
        }

        #endregion Equality Methods
    }
}
