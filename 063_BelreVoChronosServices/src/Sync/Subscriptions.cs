/*
 * Defines the persisted subscription records and how they are compared. OutlookCalendarKey
 * identifies a calendar by store and entry ID, and Subscription pairs such a key with an owner, a
 * link and a type. CompareSubscriptions, CompareTo, Equals and GetHashCode all rest on those same
 * four parts. SubscriptionData wraps the list with a format version for data-contract
 * serialization. OldSubscription has a similar shape but names its calendar by a path string.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.Serialization;

using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.Chronos.Services.Sync
{
    public class OutlookCalendarKey
    {
        /// <summary>
        /// Returns null for a key without persistent storage details, so callers must handle a
        /// missing calendar key.
        /// </summary>
        public static OutlookCalendarKey Create(OutlookObjKey key)
        {
            if (key.HasPersistentStorageDetails)
            {
                return new OutlookCalendarKey(key.StoreID, key.EntryID);
            }
            return null;
        }

        public string StoreID { get; }
        public string EntryID { get; }

        public OutlookCalendarKey(string storeID, string entryID)
        {
            StoreID = storeID;
            EntryID = entryID;
        }

        /// <summary>
        /// Compares StoreID by ordinal first, then EntryID, and at each step a null ID sorts before
        /// a non-null one. With an application, entry IDs go through CompareEntryIDs, which gives
        /// only 0 or 1, never -1. Without an application they are compared by ordinal. other must
        /// not be null.
        /// </summary>
        public int CompareKeys(OutlookCalendarKey other, OutlookApplication application)
        {
            var result = 0;

            if (other.StoreID != null)
            {
                if (StoreID != null)
                {
                    result = string.CompareOrdinal(StoreID, other.StoreID);
                }
                else
                {
                    result = -1;
                }
            }
            else if (StoreID != null)
            {
                result = 1;
            }

            if (result == 0)
            {
                if (other.EntryID != null)
                {
                    if (EntryID != null)
                    {
                        if (application != null)
                        {
                            result = application.CompareEntryIDs(EntryID, other.EntryID)
                                ? 0
                                : 1;
                        }
                        else
                        {
                            result = string.CompareOrdinal(EntryID, other.EntryID);
                        }
                    }
                    else
                    {
                        result = -1;
                    }
                }
                else if (EntryID != null)
                {
                    result = 1;
                }
            }

            return result;
        }
    }

    [DataContract]
    public class Subscription : IComparable<Subscription>
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public OutlookCalendarKey Calendar { get; set; } = null;
        [DataMember]
        public string Type { get; set; } = "Company";
        [DataMember]
        public string Owner { get; set; } = null;
        [DataMember]
        public string Link { get; set; } = null;

        /// <summary>
        /// Type is not checked. The subscription is invalid if the calendar key, the owner or the
        /// link is missing or blank.
        /// </summary>
        public bool IsValid
        {
            get
            {
                return (string.IsNullOrWhiteSpace(Calendar?.EntryID) == false) &&
                    (string.IsNullOrWhiteSpace(Calendar.StoreID) == false) &&
                    (string.IsNullOrWhiteSpace(Owner) == false) &&
                    (string.IsNullOrWhiteSpace(Link) == false);
            }
        }

        /// <summary>
        /// Folds each non-null part into the hash with its own multiplier. The calendar counts only
        /// when both IDs are set, so a key with one ID hashes like no key. Objects that Equals
        /// treats as equal have the same parts and therefore the same hash.
        /// </summary>
        public override int GetHashCode()
        {
            var hash = 1;

            if ((Calendar?.EntryID != null) &&
                (Calendar?.StoreID != null))
            {
                hash = (hash * HashEntryIdPrime) + Calendar.EntryID.GetHashCode();
                hash = (hash * HashStoreIdPrime) + Calendar.StoreID.GetHashCode();
            }

            if (Owner != null)
            {
                hash = (hash * HashOwnerPrime) + Owner.GetHashCode();
            }

            if (Link != null)
            {
                hash = (hash * HashLinkPrime) + Link.GetHashCode();
            }

            if (Type != null)
            {
                hash = (hash * HashTypePrime) + Type.GetHashCode();
            }

            return hash;
        }

        /// <summary>
        /// Passes no application, so entry IDs are compared by ordinal.
        /// </summary>
        public int CompareTo(Subscription other)
        {
            return CompareSubscriptions(other, null);
        }

        /// <summary>
        /// Orders by calendar key, then Owner, Link and Type, each by ordinal comparison with null
        /// before non-null; the first non-zero step decides. For two subscriptions with the same
        /// key and owner, links 'a' and 'b' give -1. other must not be null.
        /// </summary>
        public int CompareSubscriptions(Subscription other, OutlookApplication application)
        {
            var result = 0;

            if (other.Calendar != null)
            {
                if (Calendar != null)
                {
                    result = Calendar.CompareKeys(other.Calendar, application);
                }
                else
                {
                    result = -1;
                }
            }
            else if (Calendar != null)
            {
                result = 1;
            }

            if (result == 0)
            {
                if (other.Owner != null)
                {
                    if (Owner != null)
                    {
                        result = string.Compare(Owner, other.Owner, StringComparison.Ordinal);
                    }
                    else
                    {
                        result = -1;
                    }
                }
                else if (Owner != null)
                {
                    result = 1;
                }
            }

            if (result == 0)
            {
                if (other.Link != null)
                {
                    if (Link != null)
                    {
                        result = string.Compare(Link, other.Link, StringComparison.Ordinal);
                    }
                    else
                    {
                        result = -1;
                    }
                }
                else if (Link != null)
                {
                    result = 1;
                }
            }

            if (result == 0)
            {
                if (other.Type != null)
                {
                    if (Type != null)
                    {
                        result = string.Compare(Type, other.Type, StringComparison.Ordinal);
                    }
                    else
                    {
                        result = -1;
                    }
                }
                else if (Type != null)
                {
                    result = 1;
                }
            }

            return result;
        }

        /// <summary>
        /// Used for Reporting Only, not Data
        /// </summary>
        public DateTime LastUsageDateTime = DateTime.MinValue;

        /// <summary>
        /// Requires the exact same runtime type, so a derived instance never equals a base one;
        /// after that it defers to CompareTo.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (ReferenceEquals(obj, null))
            {
                return false;
            }

            if (ReferenceEquals(obj, this))
            {
                return true;
            }

            if (obj is Subscription)
            {
                if (GetType() != obj.GetType())
                {
                    return false;
                }
                return (CompareTo((Subscription)obj) == 0);
            }
            return false;
        }

        private const int HashEntryIdPrime = 17;
        private const int HashStoreIdPrime = 23;
        private const int HashOwnerPrime = 31;
        private const int HashLinkPrime = 13;
        private const int HashTypePrime = 19;
    }

    [DataContract]
    public class SubscriptionData
    {
        [DataMember]
        public IList<Subscription> Subscriptions { get; set; }

        /// <summary>
        /// New instances carry the current format version, 2; the private constant itself is not
        /// serialized.
        /// </summary>
        [DataMember]
        public int Version = VersionCurrent;

        private const int VersionCurrent = 2;
    }

    /// <summary>
    /// Shares Id, Owner and Link with Subscription, but holds the calendar as a path string and has
    /// no Type.
    /// </summary>
    [DataContract]
    public class OldSubscription
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string CalendarPath { get; set; }
        [DataMember]
        public string Owner { get; set; }
        [DataMember]
        public string Link { get; set; }
    }
}
