using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Versioning;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Options to control what information to include when getting a <see cref="Sheet"/> object for a worksheet.
    /// </summary>
    public sealed class SheetOptions
    {
        /// <summary>
        /// Named properties to be included in the returned <see cref="Sheet"/> in addition to the 
        /// standard name, index, and type properties. Options are: <c>usedRange</c>, <c>visibility</c>, <c>isProtected</c>, and <c>isReferenced</c>.
        /// </summary>
        public string[] Properties
        {
            get => _properties;
            set
            {
                _properties = value;
                // A fresh set is built on every assignment, so properties parsed from a previous
                // value never linger.
                var parsed = new HashSet<SheetProperties>();
                if (value != null)
                {
                    foreach (var stringProp in value)
                    {
                        // Matching ignores case, and names that match no SheetProperties value are
                        // dropped silently instead of throwing; duplicates collapse in the set.
                        if (Enum.TryParse<SheetProperties>(stringProp, true, out var sp))
                        {
                            parsed.Add(sp);
                        }
                    }
                }

                // Assigning null leaves ParsedProperties empty, not null, so callers can test
                // membership without a null check.
                ParsedProperties = parsed;
            }
        }
        private string[] _properties;


        /// <summary>
        /// Parsed properties from <see cref="Properties"/>.
        /// </summary>
        [JsonIgnore]
        public HashSet<SheetProperties> ParsedProperties { get; private set; } = new HashSet<SheetProperties>();
    }
}
