/*
 * Represents one recognised entity, identified by identity, display name and category, with
 * optional extra string fields and a mutable reference count. Ordering and equality both go
 * through CompareTo, which compares category, then identity, then name, ordinally. Two separately
 * built instances with the same three values are therefore interchangeable as keys in sorted
 * collections. EntityIdentityComparer offers an identity-only ordering instead. The reference
 * count takes no part in equality and changes only through the increment and decrement methods.
 */
using BelreVo.TaskPane.Lib;
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Orders entities by Identity alone with ordinal comparison, ignoring name and category,
    /// unlike Entity.CompareTo.
    /// </summary>
    public class EntityIdentityComparer : IComparer<Entity>
    {
        public int Compare(Entity x, Entity y)
        {
            return string.CompareOrdinal(x.Identity, y.Identity);
        }
    }

    [System.Diagnostics.DebuggerDisplay("{UserFriendlyKey}|{Identity}|{Name}|{Category}")]
    public class Entity : IComparable<Entity>, IEntity
    {
        public static string EquityCategoryName = "equity";
        public static string UnknownCategoryName = "unknown";
        private const string TickerExtraFieldName = "Ticker";
        private int _referenceCount;

        public string Identity { get; private set; }

        public string Name { get; private set; }

        public string Category { get; private set; }

        public string UserFriendlyKey
        {
            get
            {
                // Prefers the Ticker extra field when present, so an entity with identity "X123"
                // and Ticker "ABC" shows "ABC"; otherwise it falls back to Identity.
                return ExtraFields != null && ExtraFields.ContainsKey(TickerExtraFieldName)
                    ? ExtraFields[TickerExtraFieldName]
                    : Identity;
            }
        }

        public Dictionary<string, string> ExtraFields { get; private set; }

        public int ReferenceCount
        {
            get { return _referenceCount; }
        }

        public bool IsUnresolved
        {
            // True for a null or empty category and for the exact, case-sensitive "unknown"
            // category.
            get { return string.IsNullOrEmpty(Category) || string.CompareOrdinal(Category, UnknownCategoryName) == 0; }
        }

        public Entity(string identity, string name, string category)
        {
            Identity = identity;
            Name = name;
            Category = category;
            ExtraFields = new Dictionary<string, string>();
            _referenceCount = 0;
        }

        public Entity(string identity, string name, string category, IDictionary<string, string>? extraFields)
        {
            Identity = identity;
            Name = name;
            Category = category;
            // Copies the supplied dictionary so later changes by the caller do not reach this
            // entity; with null, ExtraFields is left null, which UserFriendlyKey's null check
            // handles.
            if (extraFields != null)
            {
                ExtraFields = new Dictionary<string, string>(extraFields);
            }
        }

        public Entity(Entity rhs)
            : this(rhs.Identity, rhs.Name, rhs.Category, rhs.ExtraFields)
        {
        }

        public static Entity CreateAmbiguous(string contents)
        {
            // Placeholder for text that maps to several candidates: empty identity, the text as
            // name and the unknown category, so IsUnresolved is true.
            return new Entity("", contents, UnknownCategoryName);
        }

        public void IncrementReferenceCount()
        {
            ++_referenceCount;
        }

        public void DecrementReferenceCount()
        {
            --_referenceCount;
        }

        public string TypeAndID()
        {
            // For category "equity" and Ticker "ABC" this yields "equity|ABC".
            return Category + "|" + UserFriendlyKey;
        }

        /// <summary>
        /// Combines the same three fields CompareTo compares, so entities that compare equal hash
        /// alike; Category is assumed non-null here.
        /// </summary>
        public override int GetHashCode()
        {
            var res = 1;
            if (Identity != null)
            {
                res = res * 17 + Identity.GetHashCode();
            }

            if (Name != null)
            {
                res = res * 31 + Name.GetHashCode();
            }

            res = res * 13 + Category!.GetHashCode();

            return res;
        }

        /// <summary>
        /// Compares category, then identity, then name, ordinally, and returns at the first
        /// difference; a null field sorts before a non-null one. Example: categories "equity" and
        /// "fund" give a negative result whatever the identities are.
        /// </summary>
        public int CompareTo(Entity other)
        {
            var result = 0;
            if (other.Category != null!)
            {
                if (Category != null!)
                {
                    result = string.CompareOrdinal(Category, other.Category);
                }
                else
                {
                    result = -1;
                }
            }
            else if (Category != null!)
            {
                result = 1;
            }

            if (result != 0)
            {
                return result;
            }

            if (other.Identity != null!)
            {
                if (Identity != null!)
                {
                    result = string.Compare(Identity, other.Identity, StringComparison.Ordinal);
                }
                else
                {
                    result = -1;
                }
            }
            else if (Identity != null!)
            {
                result = 1;
            }

            if (result != 0)
            {
                return result;
            }

            if (other.Name != null!)
            {
                if (Name != null!)
                {
                    result = string.Compare(Name, other.Name, StringComparison.Ordinal);
                }
                else
                {
                    result = -1;
                }
            }
            else if (Name != null!)
            {
                result = 1;
            }

            return result;
        }

        public override bool Equals(object? obj)
        {
            // Requires the exact same runtime type, so an instance of a derived type never equals
            // a base Entity; otherwise equality defers to CompareTo.
            if (obj == null || GetType() != obj.GetType())
            {
                return false;
            }

            if (System.Object.ReferenceEquals(obj, this))
            {
                return true;
            }

            Entity? other = obj as Entity;
            if (other == null)
            {
                return false;
            }

            return CompareTo(other) == 0;
        }
    }
}
