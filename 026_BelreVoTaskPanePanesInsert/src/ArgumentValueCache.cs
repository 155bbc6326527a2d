using System;
using System.Collections.Generic;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Manages saving and restoring of argument default values
    /// </summary>
    public class ArgumentValueCache
    {
        #region Data Members

        // Member to store saved argument map
        private Dictionary<string, ArgumentValueCacheEntry> ValueMap = new Dictionary<string, ArgumentValueCacheEntry>();

        #endregion

        #region Public Methods

        /// <summary>
        /// Read the argument values
        /// </summary>
        /// <param name="key">Key value representing the formula detail element</param>
        /// <param name="entry">Output cached entry</param>
        public void Read(string key, out ArgumentValueCacheEntry entry)
        {
            // A null or empty key never matches a stored entry, so it reads as a miss and the
            // output entry is null.
            if ((string.IsNullOrEmpty(key) == false) && (ValueMap.ContainsKey(key)))
            {
                var e = ValueMap[key];

                // Null entries and entries whose cell reference is no longer valid are evicted on
                // read, so callers only ever get a usable entry or null.
                if ((e == null) ||
                    ((e.CellReference != null) &&
                     (e.CellReference.IsValid == false)))
                {
                    // Remove bad values
                    this.Remove(key);
                    entry = null;
                }
                else
                {
                    // The caller gets a clone, so edits to the returned entry never alter the
                    // cached copy.
                    entry = ValueMap[key].Clone() as ArgumentValueCacheEntry;
                }
            }
            else
            {
                entry = null;
            }
        }

        /// <summary>
        /// Write the argument values
        /// </summary>
        /// <param name="key">Key value representing the formula detail element</param>
        /// <param name="entry">Input cached entry</param>
        public void Write(string key, ArgumentValueCacheEntry entry)
        {
            // Null or empty keys are ignored, so nothing is stored under them.
            if (string.IsNullOrEmpty(key))
            {
                return;
            }

            // A clone is stored rather than the caller's instance, so later changes by the caller
            // do not leak into the cache. A null entry throws here.
            if (ValueMap.ContainsKey(key))
            {
                ValueMap[key] = (entry.Clone() as ArgumentValueCacheEntry);
            }
            else
            {
                ValueMap.Add(key, (entry.Clone() as ArgumentValueCacheEntry));
            }
        }

        /// <summary>
        /// Remove the argument values
        /// </summary>
        /// <param name="key">Key value representing the formula detail element</param>
        public void Remove(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                return;
            }

            if (ValueMap.ContainsKey(key))
            {
                ValueMap.Remove(key);
            }
        }

        #endregion
    }

    /// <summary>
    /// Entry for storing cached item values
    /// </summary>
    public class ArgumentValueCacheEntry : System.ICloneable
    {
        /// <summary>
        /// New entries start with an empty value, index -1 (no selection) and no cell reference.
        /// </summary>
        public ArgumentValueCacheEntry()
        {
            this.DefaultValue = "";
            this.DefaultIndex = -1;
            this.CellReference = null;
        }

        public string DefaultValue
        {
            get;
            set;
        }

        public int DefaultIndex
        {
            get;
            set;
        }

        /// <summary>
        /// Optional cell reference
        /// </summary>
        public Lib.IReferenceExpression CellReference
        {
            get;
            set;
        }

        public object Clone()
        {
            ArgumentValueCacheEntry entry = new ArgumentValueCacheEntry();
            entry.DefaultValue = this.DefaultValue;
            entry.DefaultIndex = this.DefaultIndex;

            if (this.CellReference != null)
            {
                // The cell reference is cloned as well, so two entries never share one reference
                // object. The cast throws if the implementation is not ICloneable.
                entry.CellReference = (Lib.IReferenceExpression)((System.ICloneable)this.CellReference).Clone();
            }
            else
            {
                entry.CellReference = null;
            }

            return entry;
        }
    }
}
