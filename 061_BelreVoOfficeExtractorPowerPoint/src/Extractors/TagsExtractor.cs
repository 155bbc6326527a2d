/*
 * Copies a PowerPoint Tags collection into a name-to-value dictionary, reading each entry through
 * ComSafeAccessor. A null collection gives null, while an unreadable or non-positive count gives
 * an empty dictionary.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    public static class TagsExtractor
    {
        public static IDictionary<string, string> ExtractTags(Microsoft.Office.Interop.PowerPoint.Tags interopTags)
        {
            if (interopTags == null)
            {
                return null;
            }

            var tags = new Dictionary<string, string>();

            int? totalTags = ComSafeAccessor.TryGet<int>(() => interopTags.Count);
            if (totalTags == null || totalTags <= 0)
            {
                return tags;
            }

            for (int index = 1; index <= totalTags; index++) // Tags are 1-based, not 0-based
            {
                string name = ComSafeAccessor.TryGet(() => interopTags.Name(index));
                string value = ComSafeAccessor.TryGet(() => interopTags.Value(index));
                // Entries whose name can't be read are dropped. A repeated name is overwritten, so
                // the last value read wins.
                if (name != null)
                {
                    tags[name] = value; // Tags can have null values
                }
            }

            return tags;
        }
    }
}
