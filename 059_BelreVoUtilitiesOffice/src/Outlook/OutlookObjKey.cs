using System;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Equals and GetHashCode are overridden below, but no == operator is, so == still compares
    /// references.
    /// </summary>
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1815:OverrideEqualsAndOperatorEqualsOnValueTypes")]
    public class OutlookObjKey : IComparable<OutlookObjKey>
    {
        private string _pendingTracker;
        private string _storeID;
        private string _entryID;
        private string _occurrenceTimeStamp;
        private OutlookWindowRef _windowRef;

        public const string FolderKeyPrefix = "[F]";

        /// <summary>
        /// Sentinel pending tracker; a key carrying only this value is not valid.
        /// </summary>
        public const string DummyPendingKey = "0000000000000042|20130412091000";

        /// <summary>
        /// Dummy pending key used for mails/appointments without unique object id. Mostly used internally.
        /// </summary>
        public static OutlookObjKey DummyPendingObjKey = new OutlookObjKey(DummyPendingKey);

        /// <summary>
        /// Get or Set the pending identifier
        /// Setting this more than once will result in an ArguemntException
        /// </summary>
        public string PendingTracker
        {
            get { return _pendingTracker; }
            set
            {
                // The once-only rule checks for empty, so a null or empty value may be assigned
                // again until a non-empty one is stored.
                if (!string.IsNullOrEmpty(_pendingTracker))
                    throw new ArgumentException("Pending ID can only be set once.");

                _pendingTracker = value;
            }
        }

        /// <summary>
        /// Get or Set the Store ID
        /// Setting this more than once will result in an ArguemntException
        /// </summary>
        public string StoreID
        {
            get { return _storeID; }
            set
            {
                if (!string.IsNullOrEmpty(_storeID))
                    throw new ArgumentException("Store ID can only be set once.");

                _storeID = value;
            }
        }

        /// <summary>
        /// Get or Set the Entry ID
        /// Setting this more than once will result in an ArguemntException
        /// </summary>
        public string EntryID
        {
            get { return _entryID; }
            set
            {
                if (!string.IsNullOrEmpty(_entryID))
                    throw new ArgumentException("ID can only be set once.");

                _entryID = value;
            }
        }

        /// <summary>
        /// Get or Set the Occurrence Timestamp
        /// Setting this more than once will result in an ArguemntException
        /// </summary>
        public string OccurrenceTimeStamp
        {
            get { return _occurrenceTimeStamp; }
            set
            {
                if (!string.IsNullOrEmpty(_occurrenceTimeStamp))
                    throw new ArgumentException("Occurrence Timestamp can only be set once.");

                _occurrenceTimeStamp = value;
            }
        }

        /// <summary>
        /// Get the window reference which the object key belongs to
        /// </summary>
        public OutlookWindowRef WindowRef
        {
            get { return _windowRef; }
        }

        public bool IsValid
        {
            // Valid when it has a real pending tracker (not the dummy) or both store and entry
            // IDs; the occurrence stamp alone never makes a key valid.
            get { return (!string.IsNullOrEmpty(_pendingTracker) && _pendingTracker != DummyPendingKey) || HasPersistentStorageDetails; }
        }

        public bool HasPersistentStorageDetails
        {
            get { return (!string.IsNullOrEmpty(_storeID) && !string.IsNullOrEmpty(_entryID)); }
        }

        public bool RefersToAnOccurrence
        {
            get { return !string.IsNullOrEmpty(_occurrenceTimeStamp); }
        }

        /// <summary>
        /// Protected constructor, the base constructor for all other ctors
        /// </summary>
        protected OutlookObjKey(string pendingTracker, string storeID, string id, string occurrenceTimeStamp, OutlookWindowRef windowRef)
        {
            _pendingTracker = pendingTracker;
            _storeID = storeID;
            _entryID = id;
            _occurrenceTimeStamp = occurrenceTimeStamp;
            _windowRef = windowRef;
        }

        /// <summary>
        /// Initialize an Outlook Object Key
        /// </summary>
        public OutlookObjKey()
            : this(null, null, null, null, null)
        {
        }

        /// <summary>
        /// Initialize an Outlook Object Key with a pending identifier
        /// </summary>
        /// <param name="pendingTracker">Pending identifier</param>
        public OutlookObjKey(string pendingTracker)
            : this(pendingTracker, null, null, null, null)
        {
        }

        /// <summary>
        /// Initialize an Outlook Object Key with a store and entry ID
        /// </summary>
        /// <param name="storeID">Store ID</param>
        /// <param name="entryID">Entry ID</param>
        /// <param name="windowRef">an outlook global handle</param>
        public OutlookObjKey(string storeID, string entryID, OutlookWindowRef windowRef)
            : this(null, storeID, entryID, null, windowRef)
        {
        }

        /// <summary>
        /// Initialize an Outlook Object Key with a store and entry ID
        /// </summary>
        /// <param name="storeID">Store ID</param>
        /// <param name="entryID">Entry ID</param>
        public OutlookObjKey(string storeID, string entryID)
            : this(null, storeID, entryID, null, null)
        {
        }

        /// <summary>
        /// Initialize an Outlook Object Key with a store and entry ID plus an occurrence time-stamp
        /// </summary>
        /// <param name="storeID">Store ID</param>
        /// <param name="entryID">Entry ID</param>
        /// <param name="occurrenceTimeStamp">Occurrence Timestamp</param>
        /// <param name="windowRef">Global Window reference</param>
        public OutlookObjKey(string storeID, string entryID, string occurrenceTimeStamp, OutlookWindowRef windowRef)
            : this(null, storeID, entryID, occurrenceTimeStamp, windowRef)
        {
        }

        /// <summary>
        /// Copy constructor
        /// </summary>
        /// <param name="srcKey">source object key</param>
        public OutlookObjKey(OutlookObjKey srcKey)
            : this(srcKey.PendingTracker, srcKey.StoreID, srcKey.EntryID, srcKey.OccurrenceTimeStamp, srcKey.WindowRef)
        {
        }

        /// <summary>
        /// Compares two OutlookObjKey's and determines which is larger
        /// </summary>
        /// <seealso cref="IComparable.CompareTo"/>
        public int CompareTo(OutlookObjKey other)
        {
            // Any key sorts after null.
            if (other == null)
                return 1;

            // compare pending trackers, if set
            if (!string.IsNullOrEmpty(_pendingTracker) && !string.IsNullOrEmpty(other.PendingTracker))
                return string.CompareOrdinal(_pendingTracker, other.PendingTracker);

            // compare store/entry, this trumps occurrence tracking
            int x = 0;
            // A key with both store and entry IDs sorts after one lacking them; x stays 0 when
            // both or neither have them.
            if (HasPersistentStorageDetails)
                x++;

            if (other.HasPersistentStorageDetails)
                x--;

            if (x != 0)
                return x;

            // hey, this just got interesting, assert equality
            x = string.CompareOrdinal(_storeID, other._storeID);
            if (x != 0)
                return x;

            x = string.CompareOrdinal(_entryID, other._entryID);
            if (x != 0)
                return x;

            // hey, this just got more interesting :)
            if (RefersToAnOccurrence && other.RefersToAnOccurrence)
                x = string.CompareOrdinal(_occurrenceTimeStamp, other._occurrenceTimeStamp);
            else
                if (RefersToAnOccurrence && !other.RefersToAnOccurrence)
                    x = -1;
            else
                if (!RefersToAnOccurrence && other.RefersToAnOccurrence)
                    x = 1;

            return x;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;
            // Equality follows CompareTo, so keys with the same pending tracker are equal whatever
            // their store or entry IDs.
            if (!(obj is OutlookObjKey other))
                return false;
            return CompareTo(other) == 0;
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2303:DoNotHardcodeLocaleSpecificStrings", Justification = "We don't need culture specific comparison here. We have the OutlookObjKey.CompareTo method instead.")]
        public override int GetHashCode()
        {
            // Every invalid key hashes to 0, which keeps equal invalid keys in the same bucket.
            if (!IsValid)
                return 0;

            // Matches CompareTo, where a pending tracker on both sides decides equality alone.
            if (!string.IsNullOrEmpty(_pendingTracker))
                return _pendingTracker.GetHashCode();

            // component parts cannot be null as we insure validity first
            int hashCode = _storeID.GetHashCode() * 31 + _entryID.GetHashCode();

            // The occurrence stamp is mixed in only when set, as CompareTo tells series and
            // occurrence apart.
            if (!string.IsNullOrEmpty(_occurrenceTimeStamp))
                hashCode = _occurrenceTimeStamp.GetHashCode() + hashCode * 17;

            return hashCode;
        }
    }
}
