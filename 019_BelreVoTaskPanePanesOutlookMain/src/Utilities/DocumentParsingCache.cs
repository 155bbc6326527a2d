using System.Collections.Generic;
using BelreVo.TaskPane.Panes.OutlookMain.Models;

#pragma warning disable 1591

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    // A Document Parsing Result represents parsing results in a deep-copied format.
    // TextRanges and Entities have value-based equality, so the values are copied by-value.
    // The Collection Objects are referenced by-reference, so they need to be copied at the
    // top-level.
    public class DocumentParseResult
    {
        public string CheckSum => _checkSum;
        public Dictionary<int, TextRange> TextRanges => _textRanges;
        public Dictionary<int, Entity> Entities => _entities;
        public Dictionary<string, List<Entity>> PossibleEntities => _possibleEntities;

        private readonly string _checkSum;
        private readonly Dictionary<int, TextRange> _textRanges;
        private readonly Dictionary<int, Entity> _entities;
        private readonly Dictionary<string, List<Entity>> _possibleEntities;

        /// <summary>
        /// The collections are copied so later resets of the source map do not change this cached
        /// result; the list values are copied as well.
        /// </summary>
        public DocumentParseResult(string checkSum, EntityTextRangeMap entityTextRangeMap)
        {
            _checkSum = checkSum;
            _textRanges = new Dictionary<int, TextRange>(entityTextRangeMap.TextRanges);
            _entities = new Dictionary<int, Entity>(entityTextRangeMap.Entities);
            _possibleEntities = new Dictionary<string, List<Entity>>();

            foreach (var keyValuePair in entityTextRangeMap.PossibleEntities)
            {
                _possibleEntities.Add(keyValuePair.Key, new List<Entity>(keyValuePair.Value));
            }

        }
    }

    // A Document Parsing Cache caches document parsing results using Outlook Object Keys and
    // Document Parsing Check Sums.
    public class DocumentParseResultCache
    {
        /// <summary>
        /// _cache is keyed by content checksum; _cacheByKey records which Outlook objects have
        /// results stored.
        /// </summary>
        private readonly IDictionary<string, DocumentParseResult> _cache;
        private readonly IDictionary<object, DocumentParseResult> _cacheByKey;
        public DocumentParseResultCache()
        {
            _cache = new Dictionary<string, DocumentParseResult>();
            _cacheByKey = new Dictionary<object, DocumentParseResult>();
        }

        public void Clear()
        {
            _cache.Clear();
            _cacheByKey.Clear();
        }

        // Allow other State Checking COde to Know that this object may have restored state.
        public bool WasObjectContentsPreviouslyCached(object key)
        {
            return _cacheByKey.ContainsKey(key);
        }

        /// <summary>
        /// Returns false when no result matches the item's checksum, leaving its mapping untouched.
        /// </summary>
        public bool Populate(ContentItem contentItem)
        {
            // Prepopulate Entities in the Content Item.

            if (!_cache.ContainsKey(contentItem.CheckSum))
            {
                return false;
            }

            // Do Not Use Entities, TextRanges, and Possible Entity Objects directly.
            // Instead, use the commited deep-copied value stored in the Cache.

            DocumentParseResult _result = _cache[contentItem.CheckSum];
            if (0 != string.CompareOrdinal(_result.CheckSum, contentItem.CheckSum))
            {
                // Not Really Possible Since the Just-in-Time Population is based on the Content Item Check Sum
                return false;
            }

            //   ContentItem Entity Mapping 
            EntityTextRangeMap contentItemMapping = contentItem.EntityToTextRangeMapping;

            // The mapping takes sets, so each cached list is turned into a new HashSet, which also
            // keeps the cache's own lists unchanged.
            Dictionary<string, ISet<Entity>> possibleEntities =
                new Dictionary<string, ISet<Entity>>();
            foreach (string key in _result.PossibleEntities.Keys)
            {
                possibleEntities.Add(key, new HashSet<Entity>(_result.PossibleEntities[key]));
            }

            contentItemMapping.Reset(_result.TextRanges, _result.Entities, possibleEntities);
            return true;
        }

        // Call this method after parse request.
        public void Store(ContentItem contentItem)
        {
            // Make a Deep Copy of the Data Structures by first copying references. Each EntityTextRangeMap Child
            // Object is only modified once and never modified again and therefore we don't need a deep copy for these
            // items since we can use a default equals comparator which gives us object identity.
            //
            //  EntityTextRanges*, PossibleEntities*, PossibleEntities 
            //  /                 |                 |
            // EntityTextRangeMap 
            //  \                 |                 |
            //   ContentItem ------|---------------- 
            //
            // 1)   EntityTextRangeMap is a collection of Child Objects, so copy references to them.
            EntityTextRangeMap _entityTextRangeMap = contentItem.EntityToTextRangeMapping;

            // Stores a copy, so a later reset of the item's map cannot change the cached result.
            DocumentParseResult _result = new DocumentParseResult(contentItem.CheckSum, _entityTextRangeMap);

            // Store in Cache.
            if (_cache.ContainsKey(contentItem.CheckSum))
            {
                _cache.Remove(contentItem.CheckSum);
            }

            _cache[contentItem.CheckSum] = _result;
            // Items with no external key are cached only by checksum.
            if (contentItem.ExternalKey != null)
            {
                if (_cacheByKey.ContainsKey(contentItem.ExternalKey))
                {
                    _cacheByKey.Remove(contentItem.ExternalKey);
                }

                _cacheByKey[contentItem.ExternalKey] = _result;
            }
        }
    }
}
