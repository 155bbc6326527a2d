using System;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using NotNullAttribute = JetBrains.Annotations.NotNullAttribute;
using CanBeNullAttribute = JetBrains.Annotations.CanBeNullAttribute;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    /// <summary>
    /// Identifies a document reference to resolve.
    /// </summary>
    public sealed class ReferenceBinding : IEquatable<ReferenceBinding>
    {
        /// <summary>
        /// Backing field for the <see cref="IsSet" /> property.
        /// </summary>
        private readonly bool _isSet;

        /// <summary>
        /// Backing field for the <see cref="ReferenceName" /> property.
        /// </summary>
        private readonly string _referenceName;

        /// <summary>
        /// Gets a value representing an unset reference.
        /// </summary>
        public static ReferenceBinding Unset
        {
            get
            {
                // A new instance is returned on every access. Equality is by value, so comparing
                // with Unset works but reference identity does not.
                return new ReferenceBinding(isSet: false, referenceName: String.Empty);
            }
        }

        /// <summary>
        /// Creates a new instance of <see cref="ReferenceBinding" /> bound
        /// to a specific reference.
        /// </summary>
        /// <param name="referenceName">The name of the reference to bind.</param>
        /// <returns>A binding to the named reference.</returns>
        [Pure]
        public static ReferenceBinding Create(string referenceName)
        {
            // An empty name is accepted and still counts as set. It is distinct from Unset because
            // IsSet takes part in equality.
            Contract.Requires(referenceName != null);
            return new ReferenceBinding(isSet: true, referenceName: referenceName);
        }

        /// <summary>
        /// Gets a value indicating whether this instance has a reference set.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance has a reference set; otherwise, <c>false</c>.
        /// </value>
        public bool IsSet
        {
            get { return _isSet; }
        }

        /// <summary>
        /// Gets the name of the reference.
        /// </summary>
        /// <value>
        /// The name of the reference.
        /// </value>
        public string ReferenceName
        {
            get
            {
                return _referenceName;
            }
        }

        /// <summary>
        /// Initializes a new instance of type <see cref="ReferenceBinding"/>.
        /// </summary>
        [Pure]
        private ReferenceBinding(bool isSet, string referenceName)
        {
            Contract.Requires(referenceName != null);
            _isSet = isSet;
            _referenceName = referenceName;
        }

        #region Object overloads

        /// <summary>
        /// Determines whether the specified <see cref="ReferenceBinding" />,
        /// is equal to this instance.
        /// </summary>
        /// <param name="other">
        /// The <see cref="ReferenceBinding" /> to compare with this instance.
        /// </param>
        /// <returns>
        /// <c>true</c> if the specified <see cref="ReferenceBinding" /> is
        /// equal to this instance; otherwise, <c>false</c>.
        /// </returns>
        public bool Equals([CanBeNull] ReferenceBinding other)
        {
            if (other == null)
            {
                return false;
            }
            // Both the flag and the name must match, using ordinal string equality. For example,
            // Create("") is not equal to Unset.
            return _isSet == other._isSet
                   && _referenceName == other._referenceName;
        }

        /// <summary>
        /// Determines whether the specified <see cref="Object" />, is equal to
        /// this instance.
        /// </summary>
        /// <param name="obj">The <see cref="Object" /> to compare with this
        /// instance.</param>
        /// <returns>
        /// <c>true</c> if the specified <see cref="Object" /> is equal to this
        /// instance; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(object obj)
        {
            return Equals(other: obj as ReferenceBinding);
        }

        /// <summary>
        /// Determines whether the specified <see cref="ReferenceBinding" />.
        /// </summary>
        /// <param name="first">
        /// The first <see cref="ReferenceBinding" />
        /// to compare.
        /// </param>
        /// <param name="second">
        /// The second <see cref="ReferenceBinding" />
        /// to compare.
        /// </param>
        /// <returns>
        /// <c>true</c> if the specified <see cref="ReferenceBinding" /> is
        /// equal to the current <see cref="ReferenceBinding" />; otherwise,
        /// <c>false</c>.
        /// </returns>
        [Pure]
        public static bool operator ==([CanBeNull] ReferenceBinding first,
                                        [CanBeNull] ReferenceBinding second)
        {
            // object.Equals handles null on both sides: two nulls are equal, one null is not, and
            // otherwise it defers to the virtual Equals.
            return object.Equals(objA: first, objB: second);
        }

        /// <summary>
        /// Determines whether the specified <see cref="ReferenceBinding" /> is
        /// not equal to another <see cref="ReferenceBinding" />.
        /// </summary>
        /// <param name="first">
        /// The first <see cref="ReferenceBinding" /> to compare.
        /// </param>
        /// <param name="second">
        /// The second <see cref="ReferenceBinding" />
        /// to compare.
        /// </param>
        /// <returns>
        /// <c>true</c> if <see cref="ReferenceBinding" /> is not equal to the
        /// current <see cref="ReferenceBinding" />; otherwise, <c>false</c>.
        /// </returns>
        [Pure]
        public static bool operator !=([CanBeNull] ReferenceBinding first,
                                        [CanBeNull] ReferenceBinding second)
        {
            return !object.Equals(objA: first, objB: second);
        }

        /// <summary>
        /// Gets a hash code used to uniquely identify this object.
        /// </summary>
        public override int GetHashCode()
        {
            if (_isSet)
            {
                // The hash uses the name alone, which stays consistent with Equals because equal
                // bindings always share the name. An unset binding always hashes to 0.
                return _referenceName.GetHashCode();
            }
            return 0;
        }

        /// <summary>
        /// Gets a string representation of the <see cref="ReferenceBinding" />.
        /// </summary>
        /// <returns>A human-readable version of this instance.</returns>
        public override string ToString()
        {
            string ret;
            if (_isSet)
            {
                // For example, Create("Rev") prints as "{Rev}", and unset bindings print as
                // "{*Unset}".
                ret = "{" + _referenceName + "}";
            }
            else
            {
                ret = "{*Unset}";
            }
            return ret;
        }
        #endregion
    }
}
