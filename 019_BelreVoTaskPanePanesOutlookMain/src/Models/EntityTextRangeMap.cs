/*
 * Records which entity each recognised stretch of text maps to, along with every candidate entity
 * seen for that text. Ranges and chosen entities are keyed by the range's start index, and
 * candidate sets by the range's text. A sorted table keeps one shared instance per distinct
 * entity, so reference counts accumulate on it. AddTextRangeWithEntities builds the mapping
 * incrementally, UpdateMapping picks one candidate, and Reset rebuilds everything from snapshots.
 * Each successful change raises TextRangeUpdateHandler with the affected range.
 */
using BelreVo.TaskPane.Lib;
using System.Collections.Generic;
using System;
using System.Linq;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class EntityTextRangeMap
    {
        /// <summary>
        /// Text ranges by start index, so at most one range per index.
        /// </summary>
        private readonly Dictionary<int, TextRange> _textRanges;
        /// <summary>
        /// Entity shown for each range, under the same keys as _textRanges; ambiguous text holds a
        /// placeholder from Entity.CreateAmbiguous.
        /// </summary>
        private readonly Dictionary<int, Entity> _entities;
        /// <summary>
        /// Candidate entities keyed by the range's text, so every range with identical contents
        /// shares one set.
        /// </summary>
        private readonly Dictionary<string, ISet<Entity>> _possibleEntities;
        /// <summary>
        /// Maps each distinct entity, by CompareTo equality, to the single instance kept for it;
        /// key and value are the same object.
        /// </summary>
        private readonly SortedDictionary<Entity, Entity>? _sortedEntities;

        public event EventHandler<TextRangeUpdateEventArgs>? TextRangeUpdateHandler;

        public Dictionary<int, TextRange> TextRanges
        {
            get
            {
                return _textRanges;
            }
        }

        public Dictionary<int, Entity> Entities
        {
            get
            {
                return _entities;
            }
        }

        public Dictionary<string, ISet<Entity>> PossibleEntities
        {
            get
            {
                return _possibleEntities;
            }
        }

        public ISet<Entity>? EntitySet
        {
            get
            {
                // Returns a new sorted copy of the known entities, so callers can alter it without
                // touching the map.
                return _sortedEntities == null ? null : new SortedSet<Entity>(_sortedEntities.Keys);
            }
        }

        public IList<IEntity>? ListOfEntities
        {
            get
            {
                if (_entities == null)
                {
                    return null;
                }

                return new List<IEntity>(EntitySet!);
            }
        }

        public EntityTextRangeMap()
        {
            _textRanges = new Dictionary<int, TextRange>();
            _entities = new Dictionary<int, Entity>();
            _sortedEntities = new SortedDictionary<Entity, Entity>();
            _possibleEntities = new Dictionary<string, ISet<Entity>>();
        }

        public void AddTextRangeWithEntities(TextRange textRange, ISet<Entity> entities)
        {
            // An empty candidate set is logged and ignored, leaving the map unchanged.
            if (entities.Count <= 0)
            {
                TPLogger.Error("Tried to add a text range with no entities.");
                return;
            }

            var sameRange = false;
            TextRange? oldTextRange = null;
            // A range already starting at this index wins if it is longer; an equal length merges
            // candidates into it, and a shorter one is replaced further down.
            if (_textRanges.ContainsKey(textRange.Index))
            {
                oldTextRange = _textRanges[textRange.Index];
                if (oldTextRange.Length > textRange.Length)
                {
                    return;
                }

                sameRange = oldTextRange.Length == textRange.Length;
            }

            IList<Entity> entitiesToAdd = new List<Entity>();
            foreach (var entity in entities)
            {
                Entity? nextEntity = null;
                // Swaps each incoming entity for the stored instance equal to it, which gains one
                // reference; an unseen entity becomes the stored instance itself.
                if (_sortedEntities!.ContainsKey(entity))
                {
                    nextEntity = _sortedEntities[entity];
                }

                if (nextEntity == null)
                {
                    entity.IncrementReferenceCount();
                    _sortedEntities.Add(entity, entity);
                }
                else
                {
                    nextEntity.IncrementReferenceCount();
                }

                entitiesToAdd.Add(nextEntity ?? entity);
            }

            if (sameRange)
            {
                if (!_possibleEntities.ContainsKey(oldTextRange!.Contents!))
                {
                    _possibleEntities.Add(oldTextRange.Contents!, new SortedSet<Entity>());
                }

                var newPossibles = _possibleEntities[oldTextRange.Contents!];
                foreach (var entity in entitiesToAdd)
                {
                    if (!newPossibles.Contains(entity))
                    {
                        newPossibles.Add(entity);
                    }
                }

                // With two or more candidates for the text, the range shows an ambiguous
                // placeholder instead of a single entity.
                if (newPossibles.Count > 1)
                {
                    var entity = Entity.CreateAmbiguous(oldTextRange.Contents!);
                    _entities.Remove(oldTextRange.Index);
                    _entities.Add(oldTextRange.Index, entity);
                }

                if (entitiesToAdd.Count > 0)
                {
                    OnTextRangeUpdate(oldTextRange);
                }

                return;
            }

            // When a shorter range is replaced, each candidate of the old text releases one
            // reference, and that text's candidate set is dropped once none of them is still
            // referenced. Example: "Apple" at index 10 superseded by "Apple Inc" at index 10.
            if (oldTextRange != null && _possibleEntities.ContainsKey(oldTextRange.Contents!))
            {
                var noReference = true;
                foreach (var entity in _possibleEntities[oldTextRange.Contents!])
                {
                    entity.DecrementReferenceCount();
                    if (noReference && entity.ReferenceCount > 0)
                    {
                        noReference = false;
                    }
                }

                if (noReference)
                {
                    _possibleEntities.Remove(oldTextRange.Contents!);
                }
            }

            if (!_possibleEntities.ContainsKey(textRange.Contents!))
            {
                _possibleEntities.Add(textRange.Contents!, new SortedSet<Entity>());
            }

            var possibles = _possibleEntities[textRange.Contents!];
            foreach (var entity in entitiesToAdd)
            {
                if (!possibles.Contains(entity))
                {
                    possibles.Add(entity);
                }
            }

            // The old entries are removed first because Dictionary.Add below throws on an existing
            // index.
            if (oldTextRange != null)
            {
                _textRanges.Remove(oldTextRange.Index);
                _entities.Remove(oldTextRange.Index);
            }

            // One candidate is shown directly; several produce an ambiguous placeholder named
            // after the text.
            var newEntity = entitiesToAdd.Count > 1 ? Entity.CreateAmbiguous(textRange.Contents!) : entitiesToAdd[0];
            _entities.Add(textRange.Index, newEntity);
            _textRanges.Add(textRange.Index, textRange);

            if (entitiesToAdd.Count > 0)
            {
                OnTextRangeUpdate(textRange);
            }
        }

        /// <summary>
        /// Returns false and changes nothing unless the range index is mapped and its text has
        /// candidates. A non-null entity must also be known here and be one of those candidates;
        /// null instead resets the range to an ambiguous placeholder. On success the handler is
        /// raised.
        /// </summary>
        public bool UpdateMapping(TextRange textRange, Entity? entity)
        {
            if (!_entities.ContainsKey(textRange.Index))
            {
                return false;
            }

            var contents = textRange.Contents;
            if (!_possibleEntities.ContainsKey(contents!))
            {
                return false;
            }

            if (entity == null)
            {
                entity = Entity.CreateAmbiguous(textRange.Contents!);
            }
            else if (!_sortedEntities!.ContainsKey(entity) || !_possibleEntities[contents!].Contains(entity))
            {
                return false;
            }

            _entities[textRange.Index] = entity;
            OnTextRangeUpdate(textRange);
            return true;
        }

        /// <summary>
        /// Rebuilds the map from snapshots: first the canonical table and candidate sets, then the
        /// ranges and their entities resolved to canonical instances. Every index in textRanges
        /// must exist in entities, and each resolved entity must appear in some candidate set, or
        /// the indexer lookups throw KeyNotFoundException.
        /// </summary>
        public void Reset(IDictionary<int, TextRange> textRanges, IDictionary<int, Entity> entities, IDictionary<string, ISet<Entity>> possibleEntities)
        {
            _textRanges.Clear();
            _entities.Clear();
            _possibleEntities.Clear();
            _sortedEntities!.Clear();

            foreach (var key in possibleEntities.Keys)
            {
                // Rebuilt candidate sets are HashSets, so they rely on Entity's Equals and
                // GetHashCode rather than on ordering.
                ISet<Entity> tree = new HashSet<Entity>();
                foreach (var entity in possibleEntities[key])
                {
                    var newEntity = entity;
                    if (!_sortedEntities!.ContainsKey(entity))
                    {
                        _sortedEntities.Add(entity, entity);
                    }
                    else
                    {
                        newEntity = _sortedEntities[entity];
                    }

                    tree.Add(newEntity);
                }

                _possibleEntities[key] = tree;
            }

            foreach (var index in textRanges.Keys)
            {
                var tr = textRanges[index];
                _textRanges.Add(index, tr);
                var entity = entities[index];
                if (entity != null)
                {
                    // Unresolved entities are used as given because AddTextRangeWithEntities never
                    // enters its ambiguous placeholders into the canonical table, so looking one
                    // up would throw.
                    var newEntity = entity.IsUnresolved ? entity : _sortedEntities![entity];
                    if (newEntity != null)
                    {
                        _entities.Add(index, newEntity);
                    }
                }
            }
        }

        private void OnTextRangeUpdate(TextRange range)
        {
            // Raised synchronously on the caller's thread; nothing happens without subscribers.
            TextRangeUpdateHandler?.Invoke(this, new TextRangeUpdateEventArgs(range));
        }
    }
}
