using System;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Reference-counted wrapper around a COM object; the object is released once Dispose brings
    /// the count to zero, so Dispose before any AddRef releases at once.
    /// </summary>
    public abstract class OutlookObj : IDisposable
    {
        #region Properties
        /// <summary>
        /// Reference counter.
        /// </summary>
        private int _referenceCount;

        /// <summary>
        /// Backing COM object.
        /// </summary>
        protected abstract dynamic OutlookModelObject { get; set; }

        /// <summary>
        /// Message type.
        /// </summary>
        public abstract OutlookObjType Type { get; }
        #endregion

        #region Abstract Methods
        /// <summary>
        /// Release the Outlook Object.
        /// </summary>
        protected abstract void DoCleanup();
        #endregion

        #region Public Properties
        /// <summary>
        /// Key that bind back to parent and the origin.
        /// </summary>
        public OutlookObjKey Key { get; protected set; }

        /// <summary>
        /// Get the reference count.
        /// </summary>
        public int ReferenceCount { get { return _referenceCount; } }
        #endregion

        #region Constructor
        /// <summary>
        /// If your subclass derive OutlookObj, please ensure you call the bae constructor.
        /// </summary>
        protected OutlookObj(OutlookObjKey key)
        {
            _referenceCount = 0;
            Key = key;
        }
        #endregion
        /// <summary>
        /// Increase the Ref Counter of this Outlook COM object.
        /// </summary>
        public void AddRef()
        {
            // Not thread-safe; each AddRef must be paired with exactly one Dispose.
            _referenceCount++;
        }

        /// <summary>
        /// Release the Outlook Object.
        /// </summary>
        public void Dispose()
        {
            // The count never goes below zero, so extra Dispose calls still reach cleanup.
            if (_referenceCount > 0)
            {
                _referenceCount--;
            }

            // Runs on every Dispose while the count is zero, so subclasses must tolerate repeated
            // cleanup.
            if (_referenceCount == 0)
            {
                DoCleanup();
            }
        }
    }
}
