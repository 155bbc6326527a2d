/*
 * One unfolded feed line, split by FeedParser into field name, parameters and raw value.
 */
using System.Collections.Generic;

namespace BelreVo.Chronos.Services.Sync
{
    class FeedEntry
    {
        public string FieldName { get; set; }

        public IDictionary<string, string> Attributes { get; set; }

        public string Value { get; set; }
    }
}
