using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using NotNullAttribute = JetBrains.Annotations.NotNullAttribute;
using CanBeNullAttribute = JetBrains.Annotations.CanBeNullAttribute;


namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    /// <summary>
    /// A collection of document references indexed by
    /// <see cref="CharmString.UniqueReferenceID" />.
    /// </summary>
    public sealed partial class DocumentReferenceCollection : IEnumerable<KeyValuePair<string, DocumentReferenceValue>>,
                                                              IEquatable<DocumentReferenceCollection>
    {
        /// <summary>
        /// Underlying dictionary of resolved values.
        /// </summary>
        private readonly IDictionary<string, DocumentReferenceValue> _references;

        /// <summary>
        /// Gets a value representing an empty collection.
        /// </summary>
        [Pure]
        [NotNull]
        public static DocumentReferenceCollection Empty
        {
            get
            {
                Contract.Ensures(Contract.Result<DocumentReferenceCollection>() != null);
                return new DocumentReferenceCollection(references: Enumerable.Empty<KeyValuePair<string,
                                                                                                  DocumentReferenceValue>>());
            }
        }

        /// <summary>
        /// Gets hte number of resolved references in the document.
        /// </summary>
        public int Count
        {
            get { return _references.Count; }
        }

        /// <summary>
        /// Gets the unique reference IDs used by the collection.
        /// </summary>
        /// <value>The unique reference IDs used by the collection.</value>
        public IEnumerable<string> ReferenceNames
        {
            get
            {
                Contract.Ensures(Contract.Result<IEnumerable<string>>() != null);
                return _references.Keys;
            }
        }

        /// <summary>
        /// Gets the document reference values.
        /// </summary>
        public IEnumerable<DocumentReferenceValue> ReferenceValues
        {
            get
            {
                Contract.Ensures(Contract.Result<IEnumerable<DocumentReferenceValue>>() != null);
                return _references.Values;
            }
        }

        /// <summary>
        /// Gets a document reference by name.
        /// </summary>
        /// <param name="referenceName">Name of the reference.</param>
        /// <returns>A resolved reference for the specific name.</returns>
        [Pure]
        [NotNull]
        public DocumentReferenceValue this[[NotNull] string referenceName]
        {
            get
            {
                Contract.Requires(referenceName != null);
                Contract.Ensures(Contract.Result<DocumentReferenceValue>() != null);
                // An unknown name throws KeyNotFoundException. Check with ContainsName first.
                return _references[key: referenceName];
            }
        }

        /// <summary>
        /// Initializes a new instance of the
        /// <see cref="DocumentReferenceCollection">DocumentReferenceCollection</see>
        /// class.
        /// </summary>
        /// <param name="references">
        /// A collection of name-value pairs identifying reference names and
        /// values.
        /// </param>
        public DocumentReferenceCollection([NotNull] IEnumerable<KeyValuePair<string, DocumentReferenceValue>> references)
        {
            Contract.Requires(references != null);
            // Keys and values must be non-null. Duplicate keys make ToDictionary throw
            // ArgumentException.
            Contract.Requires(Contract.ForAll(references, kv => kv.Key != null
                                                                && kv.Value != null));
            // The input is copied into a private dictionary, so later changes to the source
            // sequence do not affect this collection.
            _references = references.ToDictionary(keySelector: kv => kv.Key, elementSelector: kv => kv.Value);
        }

        /// <summary>
        /// Determines whether the <see cref="DocumentReferenceCollection" />
        /// contains a resolved value of the given name.
        /// </summary>
        /// <param name="referenceName">Name of the reference.</param>
        /// <returns>
        /// <c>true</c> if the <see langword="DocumentReferenceCollection" />
        /// contains the name; otherwise, <c>false</c>.
        /// </returns>
        [Pure]
        public bool ContainsName([NotNull] string referenceName)
        {
            Contract.Requires(referenceName != null);
            return _references.ContainsKey(key: referenceName);
        }

        /// <summary>
        /// Gets the resolved value of the given name, if the collection holds it.
        /// </summary>
        /// <param name="name">Name of the reference.</param>
        /// <param name="value">The value; <c>null</c> when the name is not there.</param>
        /// <returns><c>true</c> if the collection contains the name; otherwise, <c>false</c>.</returns>
        [Pure]
        public bool TryGetValue([NotNull] string name, out DocumentReferenceValue value)
        {
            Contract.Requires(name != null);
            return _references.TryGetValue(key: name, value: out value);
        }

        #region IEnumerable implementation

        /// <summary>
        /// Gets an enumerator over the underlying collection.
        /// </summary>
        /// <returns>An IEnumerator instance.</returns>
        [Pure]
        [NotNull]
        public IEnumerator<KeyValuePair<string, DocumentReferenceValue>> GetEnumerator()
        {
            return _references.GetEnumerator();
        }

        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        /// <returns>
        /// An <see cref="T:System.Collections.IEnumerator" /> object that can be used to iterate through the
        /// collection.
        /// </returns>
        [Pure]
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
        #endregion

        #region Object overloads

        /// <summary>
        /// Determines whether the specified <see cref="DocumentReferenceCollection" />, is equal to this instance.
        /// </summary>
        /// <param name="other">The <see cref="DocumentReferenceCollection" /> to compare with this instance.</param>
        /// <returns>
        /// <c>true</c> if the specified <see cref="DocumentReferenceCollection" /> is equal to this instance;
        /// otherwise, <c>false</c>.
        /// </returns>
        public bool Equals(DocumentReferenceCollection other)
        {
            if (other == null)
            {
                return false;
            }
            // Equal counts plus a per-name value match in one direction is enough, because keys
            // are unique.
            if (Count != other.Count)
            {
                return false;
            }

            foreach (string name in ReferenceNames)
            {
                DocumentReferenceValue first = this[referenceName: name];
                DocumentReferenceValue second;
                if (!other.TryGetValue(name: name, out second))
                {
                    return false;
                }
                if (!object.Equals(objA: first, objB: second))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Determines whether the specified <see cref="object" />, is equal to this instance.
        /// </summary>
        /// <param name="obj">The <see cref="object" /> to compare with this instance.</param>
        /// <returns>
        /// <c>true</c> if the specified <see cref="object" /> is equal to this instance; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(object obj)
        {
            return Equals(other: obj as DocumentReferenceCollection);
        }

        /// <summary>
        /// Gets the hash code.
        /// </summary>
        /// <returns>
        /// A hash code for this instance, suitable for use in hashing algorithms and data structures like a hash
        /// table.
        /// </returns>
        public override int GetHashCode()
        {
            int ret = 0;
            // Names are sorted so that the result does not depend on dictionary order. Each
            // iteration overwrites ret, so the hash comes from the last name's value alone.
            foreach (string item in from n in ReferenceNames
                                    orderby n
                                    select n)
            {
                // This value is overwritten on the next line before it is used.
                ret = item.GetHashCode();
                ret = this[referenceName: item].GetHashCode();
            }
            return ret;
        }
        #endregion
    }
}
