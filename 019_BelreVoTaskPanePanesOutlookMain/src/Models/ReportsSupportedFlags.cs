using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Lookup for storing whether or not the report classes are supported by categories
    /// </summary>
    public class ReportsSupportedFlags
    {
        /// <summary>
        /// Maps each report name to a bit position; positions must stay within 0 to 31, since a
        /// shift on int uses only the low five bits and 32 would wrap to bit 0.
        /// </summary>
        private readonly Dictionary<string, int> _nameMapping;
        private int _reportSupportedBits;
        private int _reportTabAlwaysSelectableBits;

        /// <summary>
        /// Constructs the ReportsSupportedFlags model
        /// </summary>
        /// <param name="nameMapping">Object that defines which report names map to which bits (index) in the supported flags</param>
        public ReportsSupportedFlags(Dictionary<string, int> nameMapping)
        {
            _nameMapping = nameMapping;
            _reportSupportedBits = 0;
            _reportTabAlwaysSelectableBits = 0;
        }
        /// <summary>
        /// Marks the specific report name as being supported
        /// </summary>
        /// <param name="name">Name of report support flag to mark as supported</param>
        public void MarkAsSupported(string name)
        {
            // Unknown, empty or unmapped names throw here, while the two query methods return
            // false for the same input.
            if (string.IsNullOrEmpty(name) || _nameMapping == null || !_nameMapping.ContainsKey(name)) 
            {
                throw new ArgumentException("Unable to find given name mapping");
            }
            
            // For example, a name mapped to index 3 gives 1 << 3 = 8, setting the fourth bit.
            int bitOffset = 1 << _nameMapping[name];
            // Bits are only ever set, never cleared, so support can be added but not withdrawn on
            // the same instance.
            _reportSupportedBits |= bitOffset;
        }

        /// <summary>
        /// Determines if a report name is supported
        /// </summary>
        /// <param name="name">Name of report support flag to check</param>
        /// <returns>true iff the report name is supported</returns>
        public bool IsSupported(string name)
        {
            if(string.IsNullOrEmpty(name) || _nameMapping == null || !_nameMapping.ContainsKey(name))
            {
                return false;
            }
            
            int bitOffset = 1 << _nameMapping[name];
            return (_reportSupportedBits & bitOffset) != 0;
        }

        /// <summary>
        /// Marks the specific report name as being a search result report tab that should always be selectable
        /// </summary>
        /// <param name="name">Name of report support flag to mark as a tab always selectable</param>
        public void MarkAsTabAlwaysSelectable(string name)
        {
            if (string.IsNullOrEmpty(name) || _nameMapping == null || !_nameMapping.ContainsKey(name))
            {
                throw new ArgumentException("Unable to find given name mapping");
            }

            int bitOffset = 1 << _nameMapping[name];
            // Kept in a separate bit field so a tab can be selectable even when its report is not
            // supported.
            _reportTabAlwaysSelectableBits |= bitOffset;
        }

        /// <summary>
        /// Determines if a report name is a a search result report tab that should always be selectable
        /// </summary>
        /// <param name="name">Name of report support flag to check</param>
        /// <returns>true iff the report name is a search result report tab that should always be selectable</returns>
        public bool IsTabAlwaysSelectable(string name)
        {
            if (string.IsNullOrEmpty(name) || _nameMapping == null || !_nameMapping.ContainsKey(name))
            {
                return false;
            }

            int bitOffset = 1 << _nameMapping[name];
            return (_reportTabAlwaysSelectableBits & bitOffset) != 0;
        }
    }
}
